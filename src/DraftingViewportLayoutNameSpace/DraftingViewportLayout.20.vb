Imports devDept.Eyeshot.Entities
Imports devDept.Eyeshot
Imports devDept.Geometry
Imports devDept.Eyeshot.Control
Imports devDept.Graphics
Imports EdgeGrinding.adso
Imports devDept.Eyeshot.Translators
Imports System.Collections.Generic
Imports EdgeGrinding.solsaFen
Imports System.ComponentModel
Imports System.Math


Namespace DraftingViewportLayoutNameSpace
Partial Friend Class DraftingViewportLayout
    Inherits devDept.Eyeshot.ViewportLayout


    ''' <summary>
    ''' Returns how many edges appear exactly once among all portion edges of the solid, and leaves
    ''' those edges in EdgeLines in place of its previous contents.
    ''' </summary>
    Private Function GetSingleEdges(Sol As Solid) As Integer

        ' On any runtime error the message is shown and execution continues with the statement
        ' after the failing one, so the function carries on past a failed step.
        On Error GoTo err_Sub

        ' Each edge becomes a Line between the two vertices its indices select in that portion's
        ' own Vertices array, so matching is done on coordinates rather than on indices.
        Dim ListOfLines As New List(Of Line)
        For Each oPortion As Solid.Portion In Sol.Portions
            For Each edg As IndexLine In oPortion.Edges
                Dim p1 As devDept.Geometry.Point3D = oPortion.Vertices(edg.V1)
                Dim p2 As devDept.Geometry.Point3D = oPortion.Vertices(edg.V2)
                ListOfLines.Add(New Line(p1, p2))
            Next
        Next

       
        ' Indexed 1 to Count, with slot 0 unused; True means the line matched some other line and
        ' will be left out.
        Dim lineIsSingle(ListOfLines.Count) As Boolean

        ' Each unordered pair is compared once, and both members of a matching pair are flagged.
        ' Example: lines A, B and A reversed match at (1,3), so only B is kept and the function
        ' returns 1. With zero or one line the loop body never runs, and every line is kept.
        For i1 As Integer = 1 To ListOfLines.Count - 1
            For i2 As Integer = i1 + 1 To ListOfLines.Count
                If IsSameLine(ListOfLines(i1 - 1), ListOfLines(i2 - 1)) Then
                    lineIsSingle(i1) = True
                    lineIsSingle(i2) = True
                End If
            Next
        Next
        ' Cleared here so that the list holds only this solid's once-only edges when the count is
        ' returned.
        EdgeLines.Clear()
        For i As Integer = 1 To ListOfLines.Count
            If lineIsSingle(i) = False Then
                EdgeLines.Add(ListOfLines(i - 1))
            End If
        Next
        GetSingleEdges = EdgeLines.Count
        Exit Function

err_Sub:
        ShowErrorMessage(Err.Description, "Sub GetSingleEdges", "DraftingViewportLayout.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' True only when oMath.FnSame3DPoint reports 1 for the two coordinate triples, so the
    ''' tolerance is whatever that routine applies.
    ''' </summary>
    Private Function IsSamePoint3d(ByVal P1 As Point3D, ByVal P2 As Point3D) As Boolean
        If oMath.FnSame3DPoint(P1.X, P1.Y, P1.Z, P2.X, P2.Y, P2.Z) = 1 Then
            Return True
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' Lines match in either direction, start-to-start and end-to-end or start-to-end and
    ''' end-to-start; And and Or do not short-circuit, so all four point checks always run.
    ''' </summary>
    Private Function IsSameLine(ByVal Line1 As Line, ByVal Line2 As Line) As Boolean
        If (IsSamePoint3d(Line1.StartPoint, Line2.StartPoint) And IsSamePoint3d(Line1.EndPoint, Line2.EndPoint)) Or (IsSamePoint3d(Line1.StartPoint, Line2.EndPoint) And IsSamePoint3d(Line1.EndPoint, Line2.StartPoint)) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Rebuilds the mesh as RichSmooth with the same vertices and triangle indices, turns each
    ''' triangle into a SmoothTriangle and carries over color, color method and layer name; Nothing
    ''' in gives Nothing out.
    ''' </summary>
    Private Function SmoothMesh(original As Mesh) As Mesh
        If original Is Nothing Then Return Nothing

        ' Sized from the original counts so that each triangle slot i can be filled directly in
        ' the loop below.
        Dim smoothedMesh As New Mesh(original.Vertices.Length, original.Triangles.Length, Mesh.natureType.RichSmooth)

        smoothedMesh.Vertices = original.Vertices

        For i As Integer = 0 To original.Triangles.Length - 1
            Dim tr As IndexTriangle = original.Triangles(i)
            smoothedMesh.Triangles(i) = New SmoothTriangle(tr.V1, tr.V2, tr.V3)
        Next

        smoothedMesh.Color = original.Color
        smoothedMesh.ColorMethod = original.ColorMethod
        smoothedMesh.LayerName = original.LayerName

        Return smoothedMesh
    End Function

    ''' <summary>
    ''' Merges vertices whose X, Y and Z differences all pass oMath.FnZero, rewriting triangle
    ''' indices and shrinking the vertex array; the mesh passed in is edited directly, because
    ''' smoothedMesh refers to the same object.
    ''' </summary>
    Private Function FixMeshVertices(myMesh As Mesh) As Mesh

        Dim arrl As New List(Of Point3D())
        Dim arrlint As New List(Of Integer())
        Dim ptscnt As Integer
        Dim i1 As Integer
        Dim i2 As Integer
        Dim i3 As Integer
        Dim trcnt As Integer
        Dim moddedcount As Integer
        Dim sum As Integer
        Dim count As Integer

        ' Remove shared vertices and smooth the mesh
        On Error GoTo err_Sub

        moddedcount = 0
        Dim smoothedMesh As Mesh
        smoothedMesh = myMesh
        ' The whole pairwise scan runs twice over the mesh.
        For sum = 1 To 2

            ptscnt = smoothedMesh.Vertices.Count
            trcnt = smoothedMesh.Triangles.Count
            i1 = 1
            ' The counters are 1-based, so vertex i is stored at index i - 1, and ptscnt shrinks
            ' each time a duplicate is removed.
            Do While i1 <= ptscnt - 1
                i2 = i1 + 1
                Do While i2 <= ptscnt
                    If oMath.FnZero(smoothedMesh.Vertices(i1 - 1).X - smoothedMesh.Vertices(i2 - 1).X) = 1 And oMath.FnZero(smoothedMesh.Vertices(i1 - 1).Y - smoothedMesh.Vertices(i2 - 1).Y) = 1 And oMath.FnZero(smoothedMesh.Vertices(i1 - 1).Z - smoothedMesh.Vertices(i2 - 1).Z) = 1 Then
                        moddedcount = moddedcount + 1
                        ' For each triangle corner, an index equal to the duplicate's is first
                        ' redirected to the kept vertex, then every index above the removed slot
                        ' is decremented to follow the shift. The kept index i1 - 1 is below i2 -
                        ' 1, so it is never decremented. Example: removing index 2 as a copy of
                        ' index 0 turns triangle (2,3,1) into (0,2,1).
                        For i3 = 1 To trcnt
                            If smoothedMesh.Triangles(i3 - 1).V1 = i2 - 1 Then
                                smoothedMesh.Triangles(i3 - 1).V1 = i1 - 1
                            End If
                            If smoothedMesh.Triangles(i3 - 1).V1 > i2 - 1 Then
                                smoothedMesh.Triangles(i3 - 1).V1 = smoothedMesh.Triangles(i3 - 1).V1 - 1
                            End If
                            If smoothedMesh.Triangles(i3 - 1).V2 = i2 - 1 Then
                                smoothedMesh.Triangles(i3 - 1).V2 = i1 - 1
                            End If
                            If smoothedMesh.Triangles(i3 - 1).V2 > i2 - 1 Then
                                smoothedMesh.Triangles(i3 - 1).V2 = smoothedMesh.Triangles(i3 - 1).V2 - 1
                            End If
                            If smoothedMesh.Triangles(i3 - 1).V3 = i2 - 1 Then
                                smoothedMesh.Triangles(i3 - 1).V3 = i1 - 1
                            End If
                            If smoothedMesh.Triangles(i3 - 1).V3 > i2 - 1 Then
                                smoothedMesh.Triangles(i3 - 1).V3 = smoothedMesh.Triangles(i3 - 1).V3 - 1
                            End If
                        Next
                        ' Swapping moves the duplicate to the last slot while keeping the other
                        ' vertices in order, so ReDim Preserve can drop it. Example: [A,B,A',C]
                        ' becomes [A,B,C,A'] and then [A,B,C].
                        For count = i2 To ptscnt - 1
                            Swap(smoothedMesh.Vertices(count - 1), smoothedMesh.Vertices(count))
                        Next
                        ptscnt = ptscnt - 1
                        ReDim Preserve smoothedMesh.Vertices(ptscnt - 1)
                        ' Cancels the increment below, so the vertex that moved into slot i2 is
                        ' also compared with i1.
                        i2 = i2 - 1
                    End If
                    i2 = i2 + 1
                Loop
                i1 = i1 + 1
            Loop
        Next

        ' When anything merged, a fresh Mesh is built from the edited arrays and smoothed;
        ' otherwise the same mesh object is returned.
        If moddedcount <> 0 Then
            smoothedMesh = New Mesh(smoothedMesh.Vertices, smoothedMesh.Triangles)
            FixMeshVertices = SmoothMesh(smoothedMesh)
        Else
            FixMeshVertices = smoothedMesh
        End If
        Exit Function

err_Sub:
        ShowErrorMessage(Err.Description, "Function FixMeshVertices", "DraftingViewportLayout.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' Widens a running box by one point. iCount counts the calls, so the first point seeds both
    ''' corners and the values the corners held before are ignored. Example: points (1,5,0) then
    ''' (3,2,4) give min (1,2,0) and max (3,5,4).
    ''' </summary>
    Private Sub MinMax(ByRef iCount As Integer, MyPoint3D As devDept.Geometry.Point3D, ByRef MyBoxMin As devDept.Geometry.Point3D, ByRef MyBoxMax As devDept.Geometry.Point3D)
        iCount = iCount + 1
        If iCount = 1 Then
            MyBoxMin.X = MyPoint3D.X
            MyBoxMax.X = MyPoint3D.X
            MyBoxMin.Y = MyPoint3D.Y
            MyBoxMax.Y = MyPoint3D.Y
            MyBoxMin.Z = MyPoint3D.Z
            MyBoxMax.Z = MyPoint3D.Z
        End If
        If MyBoxMin.X > MyPoint3D.X Then
            MyBoxMin.X = MyPoint3D.X
        End If
        If MyBoxMax.X < MyPoint3D.X Then
            MyBoxMax.X = MyPoint3D.X
        End If
        If MyBoxMin.Y > MyPoint3D.Y Then
            MyBoxMin.Y = MyPoint3D.Y
        End If
        If MyBoxMax.Y < MyPoint3D.Y Then
            MyBoxMax.Y = MyPoint3D.Y
        End If
        If MyBoxMin.Z > MyPoint3D.Z Then
            MyBoxMin.Z = MyPoint3D.Z
        End If
        If MyBoxMax.Z < MyPoint3D.Z Then
            MyBoxMax.Z = MyPoint3D.Z
        End If
    End Sub

    ''' <summary>
    ''' Computes the box corners and the extents dx, dy and dz over entities that are selected and
    ''' whose layer from GetLayerName equals m_CurrentLayer. If no entity qualifies, iCount stays 0,
    ''' both corners stay at the origin and all extents are 0.
    ''' </summary>
    Private Sub GetSelectedEntitiesBox(ByRef MyBoxMin As devDept.Geometry.Point3D, ByRef MyBoxMax As devDept.Geometry.Point3D, ByRef dx As Double, ByRef dy As Double, ByRef dz As Double)
        Dim myentity As devDept.Eyeshot.Entities.Entity
        Dim iCount As Integer
        Dim I1 As Integer
        Dim sLayer As String

        MyBoxMin = New devDept.Geometry.Point3D(0, 0, 0)
        MyBoxMax = New devDept.Geometry.Point3D(0, 0, 0)
        For I As Integer = 0 To Entities.Count - 1
            myentity = Entities(I)
            sLayer = GetLayerName(myentity)
            If myentity.Selected = True And sLayer = m_CurrentLayer Then
                ' Points and lines add their defining points, while paths, arcs, circles,
                ' ellipses, curves and composite curves add only the points held in their Vertices
                ' arrays.
                If TypeOf (myentity) Is Entities.Point Then
                    Dim myPoint As Entities.Point
                    myPoint = CType(myentity, Entities.Point)
                    MinMax(iCount, myPoint.StartPoint, MyBoxMin, MyBoxMax)
                ElseIf TypeOf (myentity) Is Line Then
                    Dim myLine As Line
                    myLine = CType(myentity, Line)
                    MinMax(iCount, myLine.StartPoint, MyBoxMin, MyBoxMax)
                    MinMax(iCount, myLine.EndPoint, MyBoxMin, MyBoxMax)
                ElseIf TypeOf (myentity) Is LinearPath Then
                    Dim myLinearPath As LinearPath
                    myLinearPath = CType(myentity, LinearPath)
                    For I1 = 1 To myLinearPath.Vertices.Count
                        MinMax(iCount, myLinearPath.Vertices(I1 - 1), MyBoxMin, MyBoxMax)
                    Next
                ElseIf TypeOf (myentity) Is Arc Then
                    Dim myArc As Arc
                    myArc = CType(myentity, Arc)
                    For I1 = 1 To myArc.Vertices.Count
                        MinMax(iCount, myArc.Vertices(I1 - 1), MyBoxMin, MyBoxMax)
                    Next
                ElseIf TypeOf (myentity) Is Circle Then
                    Dim myCircle As Circle
                    myCircle = CType(myentity, Circle)
                    For I1 = 1 To myCircle.Vertices.Count
                        MinMax(iCount, myCircle.Vertices(I1 - 1), MyBoxMin, MyBoxMax)
                    Next
                ElseIf TypeOf (myentity) Is Ellipse Then
                    Dim myEllipse As Ellipse
                    myEllipse = CType(myentity, Ellipse)
                    For I1 = 1 To myEllipse.Vertices.Count
                        MinMax(iCount, myEllipse.Vertices(I1 - 1), MyBoxMin, MyBoxMax)
                    Next
                ElseIf TypeOf (myentity) Is Curve Then
                    Dim myCurve As Curve
                    myCurve = CType(myentity, Curve)
                    For I1 = 1 To myCurve.Vertices.Count
                        MinMax(iCount, myCurve.Vertices(I1 - 1), MyBoxMin, MyBoxMax)
                    Next
                ElseIf TypeOf (myentity) Is CompositeCurve Then
                    Dim myCompositeCurve As CompositeCurve
                    myCompositeCurve = CType(myentity, CompositeCurve)
                    For I1 = 1 To myCompositeCurve.Vertices.Count
                        MinMax(iCount, myCompositeCurve.Vertices(I1 - 1), MyBoxMin, MyBoxMax)
                    Next
                Else
                    ' Solid, Solid3D and Surface entities are converted to meshes with a 0.01
                    ' tolerance, and a Mesh is cloned; the two box corners of that mesh then go
                    ' through MinMax. Any other entity type yields no mesh and adds nothing.
                    Dim myMesh As Mesh
                    Dim MeshMinBX As devDept.Geometry.Point3D
                    Dim MeshMinMX As devDept.Geometry.Point3D
                    myMesh = Nothing
                    MeshMinBX = Nothing
                    MeshMinMX = Nothing
                    If TypeOf (myentity) Is Solid Then
                        myMesh = CType(CType(myentity, Solid).ConvertToMesh(True).Clone, Mesh)
                    ElseIf TypeOf (myentity) Is Solid3D Then
                        myMesh = CType(CType(myentity, Solid3D).ConvertToMesh(0.01, 2, Mesh.natureType.RichSmooth, True).Clone, Mesh)
                    ElseIf TypeOf (myentity) Is Surface Then
                        myMesh = CType((CType(myentity, Surface)).ConvertToMesh(0.01, 2, Mesh.natureType.Smooth, False).Clone, Mesh)
                    ElseIf TypeOf (myentity) Is Mesh Then
                        myMesh = CType(CType(myentity, Mesh).Clone, Mesh)
                    End If
                    If myMesh Is Nothing = False Then
                        GetMeshBox(myMesh, MeshMinBX, MeshMinMX)
                        MinMax(iCount, MeshMinBX, MyBoxMin, MyBoxMax)
                        MinMax(iCount, MeshMinMX, MyBoxMin, MyBoxMax)
                    End If
                End If
            End If 'myentity.Selected = True 
        Next

        dx = MyBoxMax.X - MyBoxMin.X
        dy = MyBoxMax.Y - MyBoxMin.Y
        dz = MyBoxMax.Z - MyBoxMin.Z
    End Sub

    ''' <summary>
    ''' Sets the corners to the per-axis minimum and maximum of the mesh vertices, seeding both from
    ''' the first vertex. A Nothing or vertex-less mesh leaves both corners as new points at the
    ''' origin.
    ''' </summary>
    Private Sub GetMeshBox(myMesh As Mesh, ByRef MyBoxMin As devDept.Geometry.Point3D, ByRef MyBoxMax As devDept.Geometry.Point3D)
        Dim I1 As Integer
        MyBoxMin = New devDept.Geometry.Point3D(0, 0, 0)
        MyBoxMax = New devDept.Geometry.Point3D(0, 0, 0)
        If myMesh Is Nothing = False Then
            For I1 = 1 To myMesh.Vertices.Length
                If I1 = 1 Then
                    MyBoxMin.X = myMesh.Vertices(I1 - 1).X
                    MyBoxMin.Y = myMesh.Vertices(I1 - 1).Y
                    MyBoxMin.Z = myMesh.Vertices(I1 - 1).Z
                    MyBoxMax.X = myMesh.Vertices(I1 - 1).X
                    MyBoxMax.Y = myMesh.Vertices(I1 - 1).Y
                    MyBoxMax.Z = myMesh.Vertices(I1 - 1).Z
                Else
                    If myMesh.Vertices(I1 - 1).X < MyBoxMin.X Then
                        MyBoxMin.X = myMesh.Vertices(I1 - 1).X
                    End If
                    If myMesh.Vertices(I1 - 1).Y < MyBoxMin.Y Then
                        MyBoxMin.Y = myMesh.Vertices(I1 - 1).Y
                    End If
                    If myMesh.Vertices(I1 - 1).Z < MyBoxMin.Z Then
                        MyBoxMin.Z = myMesh.Vertices(I1 - 1).Z
                    End If
                    If myMesh.Vertices(I1 - 1).X > MyBoxMax.X Then
                        MyBoxMax.X = myMesh.Vertices(I1 - 1).X
                    End If
                    If myMesh.Vertices(I1 - 1).Y > MyBoxMax.Y Then
                        MyBoxMax.Y = myMesh.Vertices(I1 - 1).Y
                    End If
                    If myMesh.Vertices(I1 - 1).Z > MyBoxMax.Z Then
                        MyBoxMax.Z = myMesh.Vertices(I1 - 1).Z
                    End If
                End If
            Next
        End If
    End Sub


End Class
End Namespace
