' Turns one parsed DXF entity, held as a type name plus group-code/value pairs, into an entry in
' the program's geometry arrays, and adds helpers for testing circle-rectangle overlap and
' building points. PrepareDXFEntity reads each group through kVal, resolves the layer from group 8
' and appends a record to the matching array of MyGeo. It then empties MyKey.Data so the caller
' can fill it with the next entity. Its errors are passed over with Resume Next, so a failing step
' is skipped rather than ending the import.
Option Strict Off
Option Explicit On

Imports System.Math

Partial Friend Class cGeometry

    ''' <summary>
    ''' Here it converts the ellipse start and end parameters from radians to degrees.
    ''' </summary>
    Private Const Pi As Double = 3.14159265358979

    ''' <summary>
    ''' MyKey.Type picks the branch. An unlisted type adds nothing, but its Data is still cleared at
    ''' the end.
    ''' </summary>
    Private Sub PrepareDXFEntity(ByRef MyKey As DataSet, ByRef MyGeo As Geometry, ByRef MyLayers() As CADLayer)

        On Error GoTo err_renamed
        ' The layer name comes from group 8. After NewLayer is read, the SPLINE branch reuses
        ' MyLayer as a counter.
        Dim MyLayer As Integer = FindLayer(MyLayers, kVal(MyKey.Data, 8)) 'find the right layer
        Dim NewLayer As CADLayer = MyLayers(MyLayer)
        Dim i As Integer
        Dim s As Integer
        Dim Scale As Double
        Dim Angle As Double
        Dim bCent As CadPoint
        Dim cCent As CadPoint
        Dim e As Double
        Dim f As Double
        Dim nPc As Integer
        Dim SplKnots() As Double
        Dim dCtr() As CadPoint = Nothing
        Dim eCtr() As CadPoint = Nothing

        Select Case MyKey.Type
            Case "POINT"
                ' UBound throws on an array that is still Nothing. Resume Next then skips the
                ' assignment, so i keeps 0 and the first element lands at index 0. The same
                ' happens in every branch below.
                i = UBound(MyGeo.Points) + 1
                ReDim Preserve MyGeo.Points(i)
                MyGeo.Points(i).X = kVal(MyKey.Data, 10)
                MyGeo.Points(i).Y = kVal(MyKey.Data, 20)
                MyGeo.Points(i).Layer = NewLayer
            Case "LINE"
                i = UBound(MyGeo.Lines) + 1
                ReDim Preserve MyGeo.Lines(i)
                MyGeo.Lines(i).P1.X = kVal(MyKey.Data, 10)
                MyGeo.Lines(i).P1.Y = kVal(MyKey.Data, 20)
                MyGeo.Lines(i).P2.X = kVal(MyKey.Data, 11)
                MyGeo.Lines(i).P2.Y = kVal(MyKey.Data, 21)
                MyGeo.Lines(i).Layer = NewLayer
            Case "ARC"
                i = UBound(MyGeo.Arcs) + 1
                ReDim Preserve MyGeo.Arcs(i)
                MyGeo.Arcs(i).Center.X = kVal(MyKey.Data, 10)
                MyGeo.Arcs(i).Center.Y = kVal(MyKey.Data, 20)
                MyGeo.Arcs(i).Radius = kVal(MyKey.Data, 40)
                MyGeo.Arcs(i).Angle1 = kVal(MyKey.Data, 50)
                MyGeo.Arcs(i).Angle2 = kVal(MyKey.Data, 51)
                MyGeo.Arcs(i).Layer = NewLayer
            Case "CIRCLE"
                i = UBound(MyGeo.Arcs) + 1
                ReDim Preserve MyGeo.Arcs(i)
                MyGeo.Arcs(i).Center.X = kVal(MyKey.Data, 10)
                MyGeo.Arcs(i).Center.Y = kVal(MyKey.Data, 20)
                MyGeo.Arcs(i).Radius = kVal(MyKey.Data, 40)
                MyGeo.Arcs(i).Angle1 = 0
                ' A full circle is stored as an arc running from 0 to 360.
                MyGeo.Arcs(i).Angle2 = 360
                MyGeo.Arcs(i).Layer = NewLayer
            Case "ELLIPSE"
                i = UBound(MyGeo.Ellipses) + 1
                ReDim Preserve MyGeo.Ellipses(i)
                Scale = kVal(MyKey.Data, 40)
                bCent.X = kVal(MyKey.Data, 10)
                bCent.Y = kVal(MyKey.Data, 20)
                ' Groups 11/21 are relative to the center, so they are added to get the absolute
                ' end of the major axis.
                cCent.X = bCent.X + kVal(MyKey.Data, 11)
                cCent.Y = bCent.Y + kVal(MyKey.Data, 21)
                Angle = PtPtAngle(bCent, cCent)
                e = PtLen(bCent, cCent)
                ' e is the major semi-axis and Scale is the minor/major ratio, so f is the focal
                ' distance. For example, axis (4,0) with Scale 0.5 gives e=4, a minor semi-axis of
                ' 2 and f=sqrt(16-4)≈3.46.
                f = Sqrt(e ^ 2 - (e * Scale) ^ 2)
                MyGeo.Ellipses(i).F1 = cAngPt(Angle, bCent, -f)
                MyGeo.Ellipses(i).F2 = cAngPt(Angle, bCent, f)
                ' Adding 90 to the major axis angle turns it perpendicular, so P1 is the end of
                ' the minor semi-axis.
                MyGeo.Ellipses(i).P1 = cAngPt(90 + Angle, bCent, e * Scale)
                ' Groups 41 and 42 hold radians. For example, Pi becomes 180.
                MyGeo.Ellipses(i).Angle1 = kVal(MyKey.Data, 41) * 180 / Pi
                MyGeo.Ellipses(i).Angle2 = kVal(MyKey.Data, 42) * 180 / Pi
                ' The ellipse is given a fixed resolution of 32 points.
                MyGeo.Ellipses(i).NumPoints = 32
                MyGeo.Ellipses(i).Layer = NewLayer
            Case "POLYLINE"
                i = UBound(MyGeo.PolyLines) + 1
                ReDim Preserve MyGeo.PolyLines(i)
                ' s walks Data once. Each pass skips to the next VERTEX marker, then to its group
                ' 10 and 20 values, and nPc counts the stored vertices.
                Do While s < UBound(MyKey.Data)
                    Do While MyKey.Data(s).Value <> "VERTEX" And s < UBound(MyKey.Data) : s = s + 1 : Loop
                    If s < UBound(MyKey.Data) Then
                        ReDim Preserve MyGeo.PolyLines(i).Vertex(nPc)
                        Do While MyKey.Data(s).Key <> 10 And s < UBound(MyKey.Data) : s = s + 1 : Loop
                        MyGeo.PolyLines(i).Vertex(nPc).X = MyKey.Data(s).Value
                        Do While MyKey.Data(s).Key <> 20 And s < UBound(MyKey.Data) : s = s + 1 : Loop
                        MyGeo.PolyLines(i).Vertex(nPc).Y = MyKey.Data(s).Value
                        ' Stopping at the next group 0 leaves s on the following marker, so the
                        ' outer pass starts from there.
                        Do While MyKey.Data(s).Key <> 0 And s < UBound(MyKey.Data) : s = s + 1 : Loop
                        nPc = nPc + 1
                    End If
                Loop
                MyGeo.PolyLines(i).Layer = NewLayer
            Case "SPLINE"
                ' Group 40 values go to SplKnots, group 10 points to dCtr and group 11 points to
                ' eCtr, each array growing one slot per hit.
                Do While s < UBound(MyKey.Data)
                    If MyKey.Data(s).Key = 40 Then
                        ReDim Preserve SplKnots(MyLayer)
                        SplKnots(MyLayer) = MyKey.Data(s).Value
                        MyLayer = MyLayer + 1
                    End If
                    If MyKey.Data(s).Key = 10 Then
                        ReDim Preserve dCtr(nPc)
                        dCtr(nPc).X = MyKey.Data(s).Value
                        ' The Y value is taken from the item directly after X, so the paired 20/21
                        ' group must follow at once.
                        dCtr(nPc).Y = MyKey.Data(s + 1).Value
                        nPc = nPc + 1
                    End If
                    If MyKey.Data(s).Key = 11 Then
                        ReDim Preserve eCtr(i)
                        eCtr(i).X = MyKey.Data(s).Value
                        eCtr(i).Y = MyKey.Data(s + 1).Value
                        i = i + 1
                    End If
                    s = s + 1
                Loop
                s = 0
                ' i held the group 11 count; it stays 0 when Splines is still empty and UBound fails.
                i = 0
                i = UBound(MyGeo.Splines) + 1
                ReDim Preserve MyGeo.Splines(i)
                ' The group 11 points become spline vertices; without them the group 10 points
                ' are used. The knots are collected but not stored.
                If eCtr Is Nothing Then eCtr = dCtr
                For nPc = 0 To UBound(eCtr)
                    ' s was reset to 0 above and now serves as the vertex index, growing Vertex
                    ' one slot per point.
                    ReDim Preserve MyGeo.Splines(i).Vertex(s)
                    MyGeo.Splines(i).Vertex(s) = eCtr(nPc)
                    s = s + 1
                Next
                MyGeo.Splines(i).Layer = NewLayer
            Case "TEXT", "MTEXT"
                i = UBound(MyGeo.Text) + 1
                ReDim Preserve MyGeo.Text(i)
                MyGeo.Text(i).Start.X = kVal(MyKey.Data, 10)
                MyGeo.Text(i).Start.Y = kVal(MyKey.Data, 20)
                MyGeo.Text(i).Size = kVal(MyKey.Data, 40)
                MyGeo.Text(i).Angle = kVal(MyKey.Data, 50)
                ' Group 1 holds the text string itself.
                MyGeo.Text(i).Text = kVal(MyKey.Data, 1)
                ' For MTEXT, a leading four-character formatting code in group 1 is dropped.
                If MyKey.Type = "MTEXT" AndAlso MyGeo.Text(i).Text Like "\??;*" Then MyGeo.Text(i).Text = Right(MyGeo.Text(i).Text, Len(MyGeo.Text(i).Text) - 4)
                MyGeo.Text(i).Length = 1
                MyGeo.Text(i).Layer = NewLayer
            Case "INSERT"
                i = UBound(MyGeo.Inserts) + 1
                ReDim Preserve MyGeo.Inserts(i)
                ' Group 2 is the block name, groups 41/42 the X/Y scale and group 50 the rotation.
                MyGeo.Inserts(i).Name = kVal(MyKey.Data, 2)
                MyGeo.Inserts(i).Base.X = kVal(MyKey.Data, 10)
                MyGeo.Inserts(i).Base.Y = kVal(MyKey.Data, 20)
                MyGeo.Inserts(i).ScaleX = kVal(MyKey.Data, 41)
                MyGeo.Inserts(i).ScaleY = kVal(MyKey.Data, 42)
                MyGeo.Inserts(i).Angle = kVal(MyKey.Data, 50)
                MyGeo.Inserts(i).Layer = NewLayer
            Case "DIMENSION"
                ' A DIMENSION is kept as an insert of its group 2 block. Only the name and layer
                ' are set, and the base, scales and angle keep their defaults.
                i = UBound(MyGeo.Inserts) + 1
                ReDim Preserve MyGeo.Inserts(i)
                MyGeo.Inserts(i).Name = kVal(MyKey.Data, 2)
                MyGeo.Inserts(i).Layer = NewLayer
        End Select
        ' This drops the collected pairs and leaves a single empty element, so the next entity
        ' starts from a clean list.
        ReDim MyKey.Data(0)
        Exit Sub

' Any failing step, such as UBound on an empty array, is skipped silently and execution goes on
' with the next line.
err_renamed:
        'fehler ?
        Resume Next
    End Sub

    ''' <summary>
    ''' Returns True when the rectangle spanned by SelLine, with P1 the low corner and P2 the high
    ''' one, comes nearer to the arc's center than its radius. ret reports which of nine regions
    ''' around the center the rectangle lies in.
    ''' </summary>
    Private Function CircleIntersectRect(ByRef SelLine As CadLine, ByRef MyArc As CadArc, ByRef ret As Short) As Boolean

        Dim Radius2 As Double

        On Error GoTo err_renamed
        Radius2 = MyArc.Radius ^ 2 'für performance-tuning
        CircleIntersectRect = True 'Annahme
        With SelLine
            ' Shifting into center-relative coordinates writes back to the caller's line, since
            ' SelLine is ByRef.
            .P2.X = .P2.X - MyArc.Center.X
            .P2.Y = .P2.Y - MyArc.Center.Y
            .P1.X = .P1.X - MyArc.Center.X
            .P1.Y = .P1.Y - MyArc.Center.Y

            ' P2.X below 0 puts the whole rectangle left of the center. The nearest point is then
            ' a right-hand corner or, if the rectangle spans y=0, its right edge.
            If .P2.X < 0 Then
                If .P2.Y < 0 Then
                    CircleIntersectRect = .P2.X * .P2.X + .P2.Y * .P2.Y < Radius2 : ret = 1
                Else
                    If .P1.Y > 0 Then
                        CircleIntersectRect = .P2.X * .P2.X + .P1.Y * .P1.Y < Radius2 : ret = 2
                    Else
                        ' The rectangle straddles y=0, so its nearest distance to the center is
                        ' purely horizontal.
                        CircleIntersectRect = System.Math.Abs(.P2.X) < MyArc.Radius : ret = 3
                    End If
                End If
            Else
                If .P1.X > 0 Then
                    If .P2.Y < 0 Then
                        CircleIntersectRect = .P1.X * .P1.X + .P2.Y * .P2.Y < Radius2 : ret = 4
                    Else
                        If .P1.Y > 0 Then
                            ' Example: center (0,0), radius 5, P1=(3,3), P2=(6,6) gives ret 5, and
                            ' 9+9=18<25 returns True.
                            CircleIntersectRect = .P1.X * .P1.X + .P1.Y * .P1.Y < Radius2 : ret = 5
                        Else
                            CircleIntersectRect = .P1.X < MyArc.Radius : ret = 6
                        End If
                    End If
                Else
                    If .P2.Y < 0 Then
                        CircleIntersectRect = System.Math.Abs(.P2.Y) < MyArc.Radius : ret = 7
                    Else
                        If .P1.Y > 0 Then
                            CircleIntersectRect = .P1.Y < MyArc.Radius : ret = 8
                        Else
                            ' The center lies inside the rectangle, so they overlap whatever the
                            ' radius.
                            CircleIntersectRect = True : ret = 9
                        End If
                    End If
                End If
            End If
        End With

        Exit Function
err_renamed:
        ShowErrorMessage(Err.Description, "Function CircleIntersectRect", "cGeometry.vb")
        Resume Next
    End Function

    ' Macro for creating simpler datatype
    Private Function VPt(ByRef X As Double, ByRef Y As Double) As CadPoint
        ' X and Y are only read, although they are passed ByRef. The handler reports an error and
        ' resumes.
        On Error GoTo err_renamed
        VPt.X = X
        VPt.Y = Y
        Exit Function
err_renamed:
        ShowErrorMessage(Err.Description, "Function VPt", "cGeometry.vb")
        Resume Next
    End Function
End Class
