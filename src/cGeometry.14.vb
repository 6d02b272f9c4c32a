' Box selection and file loading of drawing geometry for the cGeometry class. SelectFromBox tests
' each kind of entity in one Geometry entry against a rectangle and returns pairs of type name and
' index, recursing into the geometry built for each insert. LoadGeo fills the Geometry array from
' a tagged text file. Both use On Error handlers with Resume Next that treat error 9 from UBound
' on an unallocated array as an empty list, so empty entity arrays are skipped when selecting and
' start at index 0 when loading.
Option Strict Off
Option Explicit On

Imports System
Imports System.Math
Imports devDept
Imports VB = Microsoft.VisualBasic
Imports devDept.Eyeshot
Imports devDept.Geometry
Imports devDept.Graphics
Imports System.Data.SQLite

Partial Class cGeometry

  ''' <summary>
  ''' Fills SelArray with one entry per selected entity of MyGeo(GNum), in the order points, lines,
  ''' arcs, ellipses, splines, polylines, text, faces, inserts; Index is the entity's position in
  ''' its own array.
  ''' </summary>
  Private Sub SelectFromBox(ByRef SelLine As CadLine, ByRef MyGeo() As Geometry, ByRef GNum As Short, ByRef SelArray() As SelSet)
    On Error GoTo ErrorHandel
    Dim i As Short, j As Short
    Dim SelCount As Short, Selected As Boolean, UB As Short
    Dim TextBox As CadLine
    Dim SelCircles() As Geometry = Nothing, SelInsert() As SelSet = Nothing

    SelCount = 0

    ' The swaps put the smaller X and Y in P1, and because SelLine is ByRef the caller's box is
    ' reordered too; for example P1 (5,8), P2 (2,3) becomes P1 (2,3), P2 (5,8).
    If SelLine.P1.X > SelLine.P2.X Then Swap(SelLine.P1.X, SelLine.P2.X)
    If SelLine.P1.Y > SelLine.P2.Y Then Swap(SelLine.P1.Y, SelLine.P2.Y)
    ' Clearing first means the result holds only this call's hits, and it stays Nothing when
    ' nothing is selected.
    SelArray = Nothing

    ' For an unallocated array UBound raises error 9; the handler sets UB to -1 and resumes at the
    ' For, which then runs no times.
    UB = UBound(MyGeo(GNum).Points)
    For i = 0 To UB
      If PtInBox(SelLine, MyGeo(GNum).Points(i)) Then
        ' Each hit grows SelArray by one element, and SelCount always points at the next free
        ' slot.
        ReDim Preserve SelArray(SelCount)
        SelArray(SelCount).Type = "Point"
        SelArray(SelCount).Index = i
        SelCount += 1
      End If
    Next
    UB = UBound(MyGeo(GNum).Lines)
    For i = 0 To UB
      If LineInBox(SelLine, MyGeo(GNum).Lines(i)) Then
        ReDim Preserve SelArray(SelCount)
        SelArray(SelCount).Type = "Line"
        SelArray(SelCount).Index = i
        SelCount += 1
      End If
    Next
    UB = UBound(MyGeo(GNum).Arcs)
    For i = 0 To UB
      ' An arc is selected as a whole when its center is in the box and its diameter is smaller
      ' than both box sides; with a 10 by 6 box, radius 2 gives 4 and qualifies, while radius 3
      ' gives 6, fails 6 < 6 and falls to the tests below.
      If PtInBox(SelLine, MyGeo(GNum).Arcs(i).Center) And (MyGeo(GNum).Arcs(i).Radius * 2 < Abs(SelLine.P2.X - SelLine.P1.X) And MyGeo(GNum).Arcs(i).Radius * 2 < Abs(SelLine.P2.Y - SelLine.P1.Y)) Then
        ReDim Preserve SelArray(SelCount)
        SelArray(SelCount).Type = "Arc"
        SelArray(SelCount).Index = i
        SelCount += 1

      Else
        ' Otherwise either end point at Angle1 or Angle2 inside the box, or a crossing found by
        ' BoxArcIntersect, selects it; the branches exclude each other, so one arc adds at most
        ' one entry.
        If (PtInBox(SelLine, ArcPt(MyGeo(GNum).Arcs(i), MyGeo(GNum).Arcs(i).Angle1)) Or PtInBox(SelLine, ArcPt(MyGeo(GNum).Arcs(i), MyGeo(GNum).Arcs(i).Angle2))) = True Then
          ReDim Preserve SelArray(SelCount)
          SelArray(SelCount).Type = "Arc"
          SelArray(SelCount).Index = i
          SelCount += 1
        ElseIf BoxArcIntersect(SelLine, MyGeo(GNum).Arcs(i)) = True Then
          ReDim Preserve SelArray(SelCount)
          SelArray(SelCount).Type = "Arc"
          SelArray(SelCount).Index = i
          SelCount += 1
        End If
      End If
    Next
    UB = UBound(MyGeo(GNum).Ellipses)
    For i = 0 To UB
      ' Ellipses follow the arc pattern, with EllipseInBox in place of the diameter check.
      If PtInBox(SelLine, EllipseCenter(MyGeo(GNum).Ellipses(i))) And EllipseInBox(SelLine, MyGeo(GNum).Ellipses(i)) = True Then
        ReDim Preserve SelArray(SelCount)
        SelArray(SelCount).Type = "Ellipse"
        SelArray(SelCount).Index = i
        SelCount += 1

      Else
        If (PtInBox(SelLine, EllipsePt(MyGeo(GNum).Ellipses(i), MyGeo(GNum).Ellipses(i).Angle1)) Or PtInBox(SelLine, EllipsePt(MyGeo(GNum).Ellipses(i), MyGeo(GNum).Ellipses(i).Angle2))) = True Then
          ReDim Preserve SelArray(SelCount)
          SelArray(SelCount).Type = "Ellipse"
          SelArray(SelCount).Index = i
          SelCount += 1
        ElseIf BoxEllipseIntersect(SelLine, MyGeo(GNum).Ellipses(i)) = True Then
          ReDim Preserve SelArray(SelCount)
          SelArray(SelCount).Type = "Ellipse"
          SelArray(SelCount).Index = i
          SelCount += 1
        End If
      End If
    Next
    UB = UBound(MyGeo(GNum).Splines)
    For i = 0 To UB
      If SplineInBox(MyGeo(GNum).Splines(i), SelLine) = True Then
        ReDim Preserve SelArray(SelCount)
        SelArray(SelCount).Type = "Spline"
        SelArray(SelCount).Index = i
        SelCount += 1
      End If
    Next
    UB = UBound(MyGeo(GNum).PolyLines)
    For i = 0 To UB
      ' Segments run from vertex j to j + 1, so the loop stops one short of the last vertex; Exit
      ' For ends this polyline's segments at the first hit, giving one entry per polyline.
      For j = 0 To UBound(MyGeo(GNum).PolyLines(i).Vertex) - 1
        If LineInBox(SelLine, VLine(MyGeo(GNum).PolyLines(i).Vertex(j).X, MyGeo(GNum).PolyLines(i).Vertex(j).Y, MyGeo(GNum).PolyLines(i).Vertex(j + 1).X, MyGeo(GNum).PolyLines(i).Vertex(j + 1).Y)) = True Then
          ReDim Preserve SelArray(SelCount)
          SelArray(SelCount).Type = "PolyLine"
          SelArray(SelCount).Index = i
          SelCount += 1
          Selected = True
          Exit For
        End If
      Next
    Next
    UB = UBound(MyGeo(GNum).Text)
    For i = 0 To UB
      ' A text item is tested as a line from its Start at its Angle, as long as its Length, so it
      ' is selected when LineInBox accepts that line.
      TextBox = cAngLine(MyGeo(GNum).Text(i).Angle, MyGeo(GNum).Text(i).Start, MyGeo(GNum).Text(i).Length, False)
      If LineInBox(SelLine, TextBox) = True Then
        ReDim Preserve SelArray(SelCount)
        SelArray(SelCount).Type = "Text"
        SelArray(SelCount).Index = i
        SelCount += 1
      End If
    Next

    If MyGeo(GNum).Faces IsNot Nothing Then MyGeo(GNum).Faces.Initialize()

    UB = UBound(MyGeo(GNum).Faces)
    For i = 0 To UB
      ' A face counts when any of its three edges passes LineInBox, including the closing edge
      ' from vertex 2 back to vertex 0.
      If LineInBox(SelLine, VLine(MyGeo(GNum).Faces(i).Vertex(0).X, MyGeo(GNum).Faces(i).Vertex(0).Y, MyGeo(GNum).Faces(i).Vertex(1).X, MyGeo(GNum).Faces(i).Vertex(1).Y)) = True Or
       LineInBox(SelLine, VLine(MyGeo(GNum).Faces(i).Vertex(1).X, MyGeo(GNum).Faces(i).Vertex(1).Y, MyGeo(GNum).Faces(i).Vertex(2).X, MyGeo(GNum).Faces(i).Vertex(2).Y)) = True Or
       LineInBox(SelLine, VLine(MyGeo(GNum).Faces(i).Vertex(2).X, MyGeo(GNum).Faces(i).Vertex(2).Y, MyGeo(GNum).Faces(i).Vertex(0).X, MyGeo(GNum).Faces(i).Vertex(0).Y)) = True Then
        ReDim Preserve SelArray(SelCount)
        SelArray(SelCount).Type = "Face"
        SelArray(SelCount).Index = i
        SelCount += 1
      End If

    Next
    UB = UBound(MyGeo(GNum).Inserts)
    For i = 0 To UB
      ' CreateInsertGeo builds the insert's entities into SelCircles, and the recursive call
      ' selects from its entry 0; the box is already ordered, so the swaps there do nothing.
      CreateInsertGeo(MyGeo, MyGeo(GNum).Inserts(i), SelCircles)
      SelectFromBox(SelLine, SelCircles, 0, SelInsert)
      If isSelected(SelInsert) = True Then 'Add Insert to Selected Elements
        ReDim Preserve SelArray(SelCount)
        SelArray(SelCount).Type = "Insert"
        SelArray(SelCount).Index = i
        SelCount += 1
      End If
    Next

    Exit Sub
ErrorHandel:
    ' Error 9 means an empty array; any other error is shown, and Resume Next carries on with the
    ' following statement, so one failed test does not end the selection.
    If Err.Number = 9 Then
      UB = -1
    Else
      MsgBox(Err.Number & " - " & Err.Description)
    End If
    Resume Next
  End Sub

  ''' <summary>
  ''' Reads records, each a tag string followed by fields in a fixed order per tag, into MyGeo; the
  ''' Zoom record sets zLine's two corners.
  ''' </summary>
  Private Sub LoadGeo(ByRef zLine As CadLine, ByRef MyGeo() As Geometry, ByRef FName As String)
    On Error GoTo ErrorHandel
    Dim ErrMsg As String = ""
    Dim j As Short, Size As Short, Count As Short
    Dim i As Short
    Dim GeoName As String = ""
    Dim FVar As Short
    Dim Opening As Boolean

    FVar = FreeFile()
    ' MyGeo is cleared before the open, so a failed open leaves it empty.
    ClearGeo(MyGeo)
    ' Opening is True only around FileOpen, letting the handler tell an open failure from a bad
    ' field.
    Opening = True
    FileOpen(FVar, FName, OpenMode.Input)
    Opening = False
    Do While Not EOF(FVar)
      ' ErrMsg holds the tag; a tag matching no Case is skipped, and any fields after it are then
      ' read as tags.
      Input(FVar, ErrMsg)
      Select Case ErrMsg
        Case "Zoom"
          Input(FVar, zLine.P1.X)
          Input(FVar, zLine.P1.Y)
          Input(FVar, zLine.P2.X)
          Input(FVar, zLine.P2.Y)
        Case "GEO"
          Input(FVar, GeoName)
          ' ReDim Preserve MyGeo(i) sets the upper bound to i and keeps entries below it; the
          ' entity records that follow append to MyGeo(i) until the next GEO record.
          Input(FVar, i)
          ReDim Preserve MyGeo(i)
          MyGeo(i).Name = GeoName
        Case "Point"
          ' On an empty array UBound raises error 9, the handler sets Size to 0, and the ReDim
          ' below then creates element 0.
          Size = UBound(MyGeo(i).Points) + 1
          ReDim Preserve MyGeo(i).Points(Size)
          With MyGeo(i).Points(Size)
            Input(FVar, .X)
            Input(FVar, .Y)
            Input(FVar, .Layer.Color)
            Input(FVar, .Layer.Style)
            Input(FVar, .Layer.Width)
          End With
        Case "Line"
          Size = UBound(MyGeo(i).Lines) + 1
          ReDim Preserve MyGeo(i).Lines(Size)
          With MyGeo(i).Lines(Size)
            Input(FVar, .P1.X)
            Input(FVar, .P1.Y)
            Input(FVar, .P2.X)
            Input(FVar, .P2.Y)
            Input(FVar, .Layer.Color)
            Input(FVar, .Layer.Style)
            Input(FVar, .Layer.Width)
          End With
        Case "Arc"
          Size = UBound(MyGeo(i).Arcs) + 1
          ReDim Preserve MyGeo(i).Arcs(Size)
          With MyGeo(i).Arcs(Size)
            Input(FVar, .Center.X)
            Input(FVar, .Center.Y)
            Input(FVar, .Radius)
            Input(FVar, .Angle1)
            Input(FVar, .Angle2)
            Input(FVar, .Layer.Color)
            Input(FVar, .Layer.Style)
            Input(FVar, .Layer.Width)
          End With
        Case "Ellipse"
          Size = UBound(MyGeo(i).Ellipses) + 1
          ReDim Preserve MyGeo(i).Ellipses(Size)
          With MyGeo(i).Ellipses(Size)
            Input(FVar, .F1.X)
            Input(FVar, .F1.Y)
            Input(FVar, .F2.X)
            Input(FVar, .F2.Y)
            Input(FVar, .P1.X)
            Input(FVar, .P1.Y)
            Input(FVar, .Angle1)
            Input(FVar, .Angle2)
            Input(FVar, .NumPoints)
            Input(FVar, .Layer.Color)
            Input(FVar, .Layer.Style)
            Input(FVar, .Layer.Width)
          End With
        Case "Spline"
          Size = UBound(MyGeo(i).Splines) + 1
          ReDim Preserve MyGeo(i).Splines(Size)
          With MyGeo(i).Splines(Size)
            ' Count is the upper vertex index, not the vertex count, so Count 3 reads four X,Y
            ' pairs; polylines use the same rule.
            Input(FVar, Count)
            Input(FVar, .Layer.Color)
            Input(FVar, .Layer.Style)
            Input(FVar, .Layer.Width)
            ReDim .Vertex(Count)
            For j = 0 To Count
              Input(FVar, .Vertex(j).X)
              Input(FVar, .Vertex(j).Y)
            Next
          End With
        Case "PolyLine"
          Size = UBound(MyGeo(i).PolyLines) + 1
          ReDim Preserve MyGeo(i).PolyLines(Size)
          With MyGeo(i).PolyLines(Size)
            Input(FVar, Count)
            Input(FVar, .Layer.Color)
            Input(FVar, .Layer.Style)
            Input(FVar, .Layer.Width)
            ReDim .Vertex(Count)
            For j = 0 To Count
              Input(FVar, .Vertex(j).X)
              Input(FVar, .Vertex(j).Y)
            Next
          End With
        Case "Face"
          Size = UBound(MyGeo(i).Faces) + 1
          ReDim Preserve MyGeo(i).Faces(Size)
          With MyGeo(i).Faces(Size)
            ' Faces store the three layer values before their vertices, always reading exactly
            ' three X,Y pairs.
            Input(FVar, .Layer.Color)
            Input(FVar, .Layer.Style)
            Input(FVar, .Layer.Width)
            For j = 0 To 2
              Input(FVar, .Vertex(j).X)
              Input(FVar, .Vertex(j).Y)
            Next
          End With
        Case "Text"
          Size = UBound(MyGeo(i).Text) + 1
          ReDim Preserve MyGeo(i).Text(Size)
          With MyGeo(i).Text(Size)
            Input(FVar, .Start.X)
            Input(FVar, .Start.Y)
            Input(FVar, .Angle)
            Input(FVar, .Length)
            Input(FVar, .Size)
            ' Text records carry a font name and the string itself, but only the layer's color,
            ' not its style or width.
            Input(FVar, .Layer.FontName)
            Input(FVar, .Text)
            Input(FVar, .Layer.Color)
          End With
        Case "Insert"
          Size = UBound(MyGeo(i).Inserts) + 1
          ReDim Preserve MyGeo(i).Inserts(Size)
          With MyGeo(i).Inserts(Size)
            Input(FVar, .Name)
            Input(FVar, .Base.X)
            Input(FVar, .Base.Y)
            Input(FVar, .ScaleX)
            Input(FVar, .ScaleY)
            Input(FVar, .Angle)
          End With
      End Select
    Loop
    ' The file is closed only on this normal path after EOF.
    FileClose(FVar)
    Exit Sub
ErrorHandel:
    ' Any other error after the file opens also sets Size to 0 and reading resumes, so a bad
    ' field does not stop the load.
    If Err.Number = 53 Or Opening Then Exit Sub
    Size = 0
    Resume Next
  End Sub

End Class
