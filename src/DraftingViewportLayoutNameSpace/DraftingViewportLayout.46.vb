Imports devDept.Eyeshot
Imports devDept.Eyeshot.Entities
Imports devDept.Geometry
Imports System.Diagnostics.Debug
Imports devDept.Graphics
Imports System.Math
Imports System.Drawing.Drawing2D

Namespace DraftingViewportLayoutNameSpace
Partial Friend Class DraftingViewportLayout
    Inherits ViewportLayout

#Region "Find Shapes"
    'Find Shapes Return=Nshapes
    Function FindShapes(ByVal EntitiesList As EntityList, ByRef FindProfileType As Integer, ByRef X As Double, ByRef Y As Double, _
                        ByRef hRes() As Integer, ByRef hProfileNo() As Integer, ByRef ShapesArr(,) As Object, ByRef InArc() As Boolean, _
                        ByVal bCheckForDouble As Boolean) As Integer
        ' Collects closed outlines from the selected entities and writes one column of ShapesArr
        ' per outline. Returns the number of outlines written, or 0 when a branch point is found.
        ' Rows 1-3 hold the output X, Y and Z. Rows 4-6 hold per-vertex arc data (radius, centre
        ' X, centre Y), which is zero when there is none. Rows 13-15 hold the point list before
        ' filtering. Row 16 is 1 for an open chain and 0 for a closed one. Row 17 is always 0.
        Dim Ent As Entity, Line_ As Line, Arc1 As Arc, Ellipse1 As Ellipse, Circle1 As Circle
        Dim LinearPath1 As LinearPath, CompositeCurve1 As CompositeCurve, Point1 As Entities.Point, EllipticalArc1 As EllipticalArc, Curve1 As Curve
        Dim Vertices1() As Double, P1 As Point3D, P2 As Point3D
        Dim Valid As Boolean, p01 As Integer, p02 As Integer, p03 As Integer, p04 As Integer
        Dim ALX() As Double, VNewX() As Double, VNewY() As Double, VNewZ() As Double,
            LNewX() As Double, LNewY() As Double, LNewZ() As Double,
            X1() As Double, Y1() As Double, Z1() As Double,
            VX01() As Double, VY01() As Double, VZ01() As Double

        Dim ER As Integer, r As Integer, K As Integer, T1 As Integer, G As Integer, UB As Integer,
            Lines_Arc_Ell_ As Integer, G_V_Profile_i As Integer, VLine_i As Integer,
            SShape_Type() As ItemType, SShape_Array() As Object, G_P() As Integer, Selected() As Boolean,
            dObj() As dObject, dObjEntsCount As Integer, Item_ As Integer,
            SArc() As ArcObject, bSArc() As Boolean, PointInArc() As Boolean,
            PointsCount As Integer, FilterCount As Integer, ArcCount As Integer,
            InPolySpot As Boolean, bFoundTrue As Boolean
        Dim X0() As Double, Y0() As Double, Point_i() As Integer, PointData_i(,) As Integer, G_Point As Integer
        Dim arcAngle As Double
        Dim LDNewX() As Double, LDNewY() As Double, LDNewZ() As Double
        ' Any runtime error resumes at the statement after the one that failed. A failure
        ' therefore leaves partly filled outputs and a count, not an exception.
        On Error GoTo Exception
        ' G_V_Profile_i is both the profile counter and the last written ShapesArr column. Each
        ' write adds 1 first and then fills that column, so the first profile lands in column 1
        ' and the value returned at the end is the column count.
        G_V_Profile_i = 0
        ' Columns are 1-based profile numbers, and column 0 stays empty.
        ReDim ShapesArr(18, 0)
        ' Only entities whose Selected flag is True take part. This count sizes every
        ' per-selection array, and both passes number the selected entities from 1 up to it in
        ' list order.
        Lines_Arc_Ell_ = 0
        For Each Ent In EntitiesList
            If Ent.Selected = True Then Lines_Arc_Ell_ = Lines_Arc_Ell_ + 1
        Next Ent
        ' With nothing selected, the result is 0 and ShapesArr has no profile columns.
        If Lines_Arc_Ell_ = 0 Then FindShapes = 0 : Exit Function
        ' These arrays are 1-based, with index 0 left empty. G_P maps a selection ordinal to an
        ' index in EntitiesList.
        ReDim G_P(Lines_Arc_Ell_), Selected(Lines_Arc_Ell_)

        ' SShape_Type(k) tags selection ordinal k as a line, a polyline or an ellipse.
        ' SShape_Array(k) holds its flat segment array. Later steps find the data for an entity
        ' index by searching G_P for it, not by reading the list again.
        ReDim SShape_Type(Lines_Arc_Ell_), SShape_Array(Lines_Arc_Ell_)
        ' Points2D, a member of this class, is emptied at the start of every call, before any
        ' entity is read.
        Points2D.Clear()
        Item_ = 0
        ' p01 is the zero-based list index, while Item_ is the one-based selection ordinal. Item_
        ' only advances for selected entities, so the two drift apart when unselected entities sit
        ' in between.
        For p01 = 0 To EntitiesList.Count - 1
            ' Valid is reset for every list entry, so a closed result from the previous entity
            ' cannot carry over. Unselected entries and entity types not matched below leave it
            ' False.
            Valid = False
            Ent = EntitiesList.Item(p01)
            If Ent.Selected = True Then
                Item_ = Item_ + 1
                G_P(Item_) = p01
                If TypeOf Ent Is Line Then
                    SShape_Type(Item_) = ItemType.Line_i
                    Line_ = Ent
                    ' A line uses the same six-value layout as one polyline segment, with index 0
                    ' left empty. Later code can then read a line and a single segment through the
                    ' same indexes.
                    ReDim ALX(6)
                    ALX(1) = Line_.StartPoint.X
                    ALX(2) = Line_.StartPoint.Y
                    ALX(3) = Line_.StartPoint.Z
                    ALX(4) = Line_.EndPoint.X
                    ALX(5) = Line_.EndPoint.Y
                    ALX(6) = Line_.EndPoint.Z
                    ' Coordinates are moved to the working plane before any comparison. All later
                    ' point matching uses X and Y only.
                    GetWorkingPlaneXYZ(ALX(1), ALX(2), ALX(3))
                    GetWorkingPlaneXYZ(ALX(4), ALX(5), ALX(6))
                    SShape_Array(Item_) = ALX
                ElseIf TypeOf Ent Is Entities.Point Then
                    Point1 = Ent
                    SShape_Type(Item_) = ItemType.Point_i
                    ' A point becomes a one-vertex list at index 1, with index 0 unused as in
                    ' every vertex list here.
                    ReDim X1(1), Y1(1), Z1(1), VX01(1), VY01(1), VZ01(1)
                    X1(1) = Point1.StartPoint.X
                    Y1(1) = Point1.StartPoint.Y
                    Z1(1) = Point1.StartPoint.Z
                    GetWorkingPlaneXYZ(X1(1), Y1(1), Z1(1))
                    ReDim ALX(3)
                    ALX(1) = X1(1)
                    ALX(2) = Y1(1)
                    ALX(3) = Z1(1)
                    SShape_Array(Item_) = ALX
                    VX01(1) = 0
                    VY01(1) = 0
                    VZ01(1) = 0
                    ' A point entity becomes a one-vertex profile with zero arc data.
                    If FindProfileType = 1 Then
                        ' With FindProfileType = 1, the caller's X and Y are tested against this
                        ' entity's vertex list. Any other value accepts every entity without a
                        ' test.
                        InPolySpot = oMath.PointInPolygon(X, Y, X1, Y1)
                    Else
                        InPolySpot = True
                    End If
                    If InPolySpot = True Then
                        ' Clone gives the output its own copies. Reusing X1, Y1 and Z1 for the
                        ' next entity therefore does not change a column that has already been
                        ' written.
                        LDNewX = X1.Clone : LDNewY = Y1.Clone : LDNewZ = Z1.Clone
                        ReDim VX01(UboundDblX(X1)), VY01(UboundDblX(X1)), VZ01(UboundDblX(X1)) : ReDim InArc(UboundDblX(X1))
                        ' hRes and hProfileNo are parallel, 1-based arrays. hRes(k) is an index
                        ' into EntitiesList, and hProfileNo(k) is the ShapesArr column that entity
                        ' went into.
                        Selected(Item_) = True : VLine_i += 1 : ReDim Preserve hRes(VLine_i)
                        hRes(VLine_i) = G_P(Item_) : ReDim Preserve hProfileNo(VLine_i) : G_V_Profile_i = G_V_Profile_i + 1 : hProfileNo(VLine_i) = G_V_Profile_i
                        ' ReDim Preserve can only grow the last dimension of a two-dimensional
                        ' array. This is why each profile is a column and the row count of 18
                        ' stays fixed.
                        ReDim Preserve ShapesArr(18, G_V_Profile_i)
                        ShapesArr(1, G_V_Profile_i) = X1.Clone : ShapesArr(2, G_V_Profile_i) = Y1.Clone : ShapesArr(3, G_V_Profile_i) = Z1.Clone
                        ShapesArr(4, G_V_Profile_i) = VX01.Clone : ShapesArr(5, G_V_Profile_i) = VY01.Clone : ShapesArr(6, G_V_Profile_i) = VZ01.Clone
                        ShapesArr(13, G_V_Profile_i) = LDNewX.Clone() : ShapesArr(14, G_V_Profile_i) = LDNewY.Clone()
                        ShapesArr(15, G_V_Profile_i) = LDNewZ.Clone()
                        ' A point profile is written as closed (row 16 = 0), and it never becomes
                        ' a chain record later.
                        ShapesArr(16, G_V_Profile_i) = 0
                        ShapesArr(17, G_V_Profile_i) = 0
                        ' In point-test mode the first accepted outline ends the search, and its
                        ' column number is returned.
                        If FindProfileType = 1 Then
                            FindShapes = G_V_Profile_i : Exit Function
                        End If
                    End If
                ElseIf TypeOf Ent Is LinearPath Then
                    SShape_Type(Item_) = ItemType.Polyline_i
                    LinearPath1 = Ent
                    ' An empty path keeps no segment data and is not valid.
                    If LinearPath1.Vertices.Count <> 0 Then
                        ReDim X1(LinearPath1.Vertices.Count), Y1(LinearPath1.Vertices.Count), Z1(LinearPath1.Vertices.Count)
                        For p02 = 1 To LinearPath1.Vertices.Count
                            X1(p02) = LinearPath1.Vertices(p02 - 1).X
                            Y1(p02) = LinearPath1.Vertices(p02 - 1).Y
                            Z1(p02) = LinearPath1.Vertices(p02 - 1).Z
                            GetWorkingPlaneXYZ(X1(p02), Y1(p02), Z1(p02))
                        Next
                        ' Six values per segment: start X, Y, Z, then end X, Y, Z, starting at
                        ' index 1. A 4-vertex path gives 3 segments, an upper bound of (4 - 1) * 6
                        ' + 1 = 19, and fills indexes 1 to 18.
                        ReDim ALX((LinearPath1.Vertices.Count - 1) * 6 + 1)
                        G = 0
                        ' The loop stops one short of the last vertex because each step also reads
                        ' vertex p02 + 1. The last vertex is therefore written only as the end of
                        ' the final segment.
                        For p02 = 1 To LinearPath1.Vertices.Count - 1
                            ALX(G + 1) = X1(p02) : ALX(G + 2) = Y1(p02) : ALX(G + 3) = Z1(p02)
                            ALX(G + 4) = X1(p02 + 1) : ALX(G + 5) = Y1(p02 + 1) : ALX(G + 6) = Z1(p02 + 1)
                            G = G + 6
                        Next
                        SShape_Array(Item_) = ALX
                        ' Closure is tested in X and Y only, after conversion to the working
                        ' plane.
                        If oMath.FnSamePoint(X1(1), Y1(1), X1(UboundDblX(X1)), Y1(UboundDblX(Y1))) = 1 Then
                            Valid = True
                        End If
                    End If
                ElseIf TypeOf Ent Is EllipticalArc Then
                    SShape_Type(Item_) = ItemType.Polyline_i
                    EllipticalArc1 = Ent
                    P1 = EllipticalArc1.StartPoint 'Oct 8 2020
                    P2 = EllipticalArc1.EndPoint 'Oct 8 2020
                    ' UboundDblX(X1) below equals the vertex count, because X1 was sized to it.
                    ' The segment layout is therefore the same as for LinearPath: (n - 1) * 6 + 1
                    ' slots.
                    ReDim X1(EllipticalArc1.Vertices.Count), Y1(EllipticalArc1.Vertices.Count), Z1(EllipticalArc1.Vertices.Count)
                    For p02 = 1 To EllipticalArc1.Vertices.Count
                        X1(p02) = EllipticalArc1.Vertices(p02 - 1).X
                        Y1(p02) = EllipticalArc1.Vertices(p02 - 1).Y
                        Z1(p02) = EllipticalArc1.Vertices(p02 - 1).Z
                        GetWorkingPlaneXYZ(X1(p02), Y1(p02), Z1(p02))
                    Next
                    ReDim ALX((UboundDblX(X1) - 1) * 6 + 1)
                    G = 0

                    For p02 = 1 To UboundDblX(X1) - 1
                        ALX(G + 1) = X1(p02) : ALX(G + 2) = Y1(p02) : ALX(G + 3) = Z1(p02)
                        ALX(G + 4) = X1(p02 + 1) : ALX(G + 5) = Y1(p02 + 1) : ALX(G + 6) = Z1(p02 + 1)
                        G = G + 6
                    Next
                    SShape_Array(Item_) = ALX
                    ' Elliptical arcs use the same FnSamePoint closure test as paths. Only one
                    ' whose ends meet becomes a closed profile in this pass.
                    If oMath.FnSamePoint(X1(1), Y1(1), X1(UboundDblX(X1)), Y1(UboundDblX(Y1))) = 1 Then
                        Valid = True
                    End If
                ElseIf TypeOf Ent Is Curve Then
                    SShape_Type(Item_) = ItemType.Polyline_i
                    Curve1 = Ent
                    P1 = Curve1.StartPoint
                    P2 = Curve1.EndPoint
                    ReDim X1(Curve1.Vertices.Count), Y1(Curve1.Vertices.Count), Z1(Curve1.Vertices.Count)
                    For p02 = 1 To Curve1.Vertices.Count
                        X1(p02) = Curve1.Vertices(p02 - 1).X
                        Y1(p02) = Curve1.Vertices(p02 - 1).Y
                        Z1(p02) = Curve1.Vertices(p02 - 1).Z
                        GetWorkingPlaneXYZ(X1(p02), Y1(p02), Z1(p02))
                    Next
                    ' Curves are turned into segments the same way. A curve with 5 vertices gives
                    ' 4 segments and an upper bound of 25.
                    ReDim ALX((UboundDblX(X1) - 1) * 6 + 1)
                    G = 0
                    For p02 = 1 To UboundDblX(X1) - 1
                        ALX(G + 1) = X1(p02) : ALX(G + 2) = Y1(p02) : ALX(G + 3) = Z1(p02)
                        ALX(G + 4) = X1(p02 + 1) : ALX(G + 5) = Y1(p02 + 1) : ALX(G + 6) = Z1(p02 + 1)
                        G = G + 6
                    Next
                    SShape_Array(Item_) = ALX
                    ' An open curve stays unmarked here and gets a chain record in the second
                    ' pass.
                    If oMath.FnSamePoint(X1(1), Y1(1), X1(UboundDblX(X1)), Y1(UboundDblX(Y1))) = 1 Then
                        Valid = True
                    End If
                ElseIf TypeOf Ent Is CompositeCurve Then
                    SShape_Type(Item_) = ItemType.Polyline_i
                    CompositeCurve1 = Ent
                    P1 = CompositeCurve1.StartPoint
                    P2 = CompositeCurve1.EndPoint
                    ReDim X1(CompositeCurve1.Vertices.Count), Y1(CompositeCurve1.Vertices.Count), Z1(CompositeCurve1.Vertices.Count)
                    For p02 = 1 To CompositeCurve1.Vertices.Count
                        X1(p02) = CompositeCurve1.Vertices(p02 - 1).X
                        Y1(p02) = CompositeCurve1.Vertices(p02 - 1).Y
                        Z1(p02) = CompositeCurve1.Vertices(p02 - 1).Z
                        GetWorkingPlaneXYZ(X1(p02), Y1(p02), Z1(p02))
                    Next
                    ' Composite curves are read through their Vertices list like the other curve
                    ' types, so they become one flat list of segments.
                    ReDim ALX((UboundDblX(X1) - 1) * 6 + 1)
                    G = 0

                    For p02 = 1 To UboundDblX(X1) - 1
                        ALX(G + 1) = X1(p02) : ALX(G + 2) = Y1(p02) : ALX(G + 3) = Z1(p02)
                        ALX(G + 4) = X1(p02 + 1) : ALX(G + 5) = Y1(p02 + 1) : ALX(G + 6) = Z1(p02 + 1)
                        G = G + 6
                    Next
                    SShape_Array(Item_) = ALX
                    If oMath.FnSamePoint(X1(1), Y1(1), X1(UboundDblX(X1)), Y1(UboundDblX(Y1))) = 1 Then
                        Valid = True
                    End If
                ElseIf TypeOf Ent Is Arc Then
                    SShape_Type(Item_) = ItemType.Polyline_i
                    Arc1 = Ent
                    P1 = Arc1.StartPoint
                    P2 = Arc1.EndPoint
                    Dim PC As Point3D, Rad As Double
                    PC = Arc1.Center : Rad = Arc1.Radius
                    ' An arc with 3 or fewer vertices is not converted. It keeps no segment data
                    ' and is never valid.
                    If Arc1.Vertices.Count > 3 Then
                        ReDim X1(Arc1.Vertices.Count), Y1(Arc1.Vertices.Count), Z1(Arc1.Vertices.Count)
                        For p02 = 1 To Arc1.Vertices.Count
                            X1(p02) = Arc1.Vertices(p02 - 1).X
                            Y1(p02) = Arc1.Vertices(p02 - 1).Y
                            Z1(p02) = Arc1.Vertices(p02 - 1).Z
                            GetWorkingPlaneXYZ(X1(p02), Y1(p02), Z1(p02))
                        Next
                        ' After conversion an arc is stored as a polyline, so later steps treat it
                        ' exactly like a path of short segments.
                        ReDim ALX((UboundDblX(X1) - 1) * 6 + 1)
                        G = 0
                        For p02 = 1 To UboundDblX(X1) - 1
                            ALX(G + 1) = X1(p02) : ALX(G + 2) = Y1(p02) : ALX(G + 3) = Z1(p02)
                            ALX(G + 4) = X1(p02 + 1) : ALX(G + 5) = Y1(p02 + 1) : ALX(G + 6) = Z1(p02 + 1)
                            G = G + 6
                        Next
                        SShape_Array(Item_) = ALX
                        ' Arcs are tested for closure by exact equality, not FnSamePoint.
                        If X1(1) = X1(UboundDblX(X1)) And Y1(1) = Y1(UboundDblX(Y1)) Then
                            Valid = True
                        End If
                    End If
                ElseIf TypeOf Ent Is Circle Then
                    ' Circles and ellipses count as closed without any endpoint test.
                    SShape_Type(Item_) = ItemType.Ellipse_i
                    Circle1 = Ent
                    Dim PC As Point3D, Rad As Double
                    PC = Circle1.Center : Rad = Circle1.Radius
                    ' A circle's vertices are read and laid out as segments just like a path.
                    ReDim X1(Circle1.Vertices.Count), Y1(Circle1.Vertices.Count), Z1(Circle1.Vertices.Count)
                    For p02 = 1 To Circle1.Vertices.Count
                        X1(p02) = Circle1.Vertices(p02 - 1).X
                        Y1(p02) = Circle1.Vertices(p02 - 1).Y
                        Z1(p02) = Circle1.Vertices(p02 - 1).Z
                        GetWorkingPlaneXYZ(X1(p02), Y1(p02), Z1(p02))
                    Next
                    ' No closure test is made for a circle. If its first and last vertex coincide,
                    ' the trim step below removes the repeat.
                    ReDim ALX((UboundDblX(X1) - 1) * 6 + 1)
                    G = 0

                    For p02 = 1 To UboundDblX(X1) - 1
                        ALX(G + 1) = X1(p02) : ALX(G + 2) = Y1(p02) : ALX(G + 3) = Z1(p02)
                        ALX(G + 4) = X1(p02 + 1) : ALX(G + 5) = Y1(p02 + 1) : ALX(G + 6) = Z1(p02 + 1)
                        G = G + 6
                    Next
                    SShape_Array(Item_) = ALX
                    Valid = True
                ElseIf TypeOf Ent Is Ellipse Then
                    SShape_Type(Item_) = ItemType.Ellipse_i
                    Ellipse1 = Ent

                    Dim PC As Point3D, R1 As Double, R2 As Double
                    PC = Ellipse1.Center : R1 = Ellipse1.RadiusX : R2 = Ellipse1.RadiusY
                    ' An ellipse follows the same steps as a circle, with its own vertex list and
                    ' an unconditional Valid.
                    ReDim X1(Ellipse1.Vertices.Count), Y1(Ellipse1.Vertices.Count), Z1(Ellipse1.Vertices.Count)
                    For p02 = 1 To Ellipse1.Vertices.Count
                        X1(p02) = Ellipse1.Vertices(p02 - 1).X
                        Y1(p02) = Ellipse1.Vertices(p02 - 1).Y
                        Z1(p02) = Ellipse1.Vertices(p02 - 1).Z
                        GetWorkingPlaneXYZ(X1(p02), Y1(p02), Z1(p02))
                    Next
                    ReDim ALX((UboundDblX(X1) - 1) * 6 + 1)
                    G = 0
                    For p02 = 1 To UboundDblX(X1) - 1
                        ALX(G + 1) = X1(p02) : ALX(G + 2) = Y1(p02) : ALX(G + 3) = Z1(p02)
                        ALX(G + 4) = X1(p02 + 1) : ALX(G + 5) = Y1(p02 + 1) : ALX(G + 6) = Z1(p02 + 1)
                        G = G + 6
                    Next
                    SShape_Array(Item_) = ALX
                    Valid = True
                End If
            End If
            ' Only closed entities are valid here. Marking them Selected makes the second pass
            ' skip them.
            If Valid Then
                ' Selected is set before the point test. A closed entity that does not contain X
                ' and Y is therefore still skipped by the chaining pass, and it is never joined to
                ' open pieces.
                Selected(Item_) = True
                ' The V arrays are sized to the vertex list so that the reversal below can work on
                ' all six arrays together.
                ReDim VX01(UboundDblX(X1)), VY01(UboundDblX(X1)), VZ01(UboundDblX(X1))

                ' Every closed entity is stored clockwise. Chained profiles later in this function
                ' get no such step.
                If IsClockwise(X1, Y1) = False Then
                    ' ReverceVertices gets all six arrays, so the per-vertex arrays keep the same
                    ' length and order as X1, Y1 and Z1.
                    ReverceVertices(X1, Y1, Z1, VX01, VY01, VZ01)
                End If
                'Nov-17-2016
                If FindProfileType = 1 Then
                    ' The point test runs after the orientation step, on the same vertex list that
                    ' will be written.
                    InPolySpot = oMath.PointInPolygon(X, Y, X1, Y1)
                Else
                    InPolySpot = True
                End If
                If InPolySpot = True Then
                    ' The repeated closing vertex is removed so the first point is stored once. A
                    ' square given as 5 points keeps 4.
                    If FnSamePoint(X1(1), Y1(1), X1(UboundDblX(X1)), Y1(UboundDblX(X1))) = 1 Then
                        ReDim Preserve X1(UboundDblX(X1) - 1), Y1(UboundDblX(Y1) - 1), Z1(UboundDblX(Z1) - 1), VX01(UboundDblX(VX01) - 1), VY01(UboundDblX(VY01) - 1), VZ01(UboundDblX(VZ01) - 1)
                    End If
                    ' Rows 13 to 15 are copied after trimming and reversal. For a closed entity
                    ' they therefore hold the same points as rows 1 to 3.
                    LDNewX = X1.Clone : LDNewY = Y1.Clone : LDNewZ = Z1.Clone

                    ' The V arrays are reset after trimming, so closed entities carry zeros in
                    ' rows 4-6. InArc is resized for every emitted profile; the caller sees the
                    ' size of the last one.
                    ReDim VX01(UboundDblX(X1)), VY01(UboundDblX(X1)), VZ01(UboundDblX(X1)) : ReDim InArc(UboundDblX(X1))
                    Selected(Item_) = True : VLine_i += 1
                    ReDim Preserve hRes(VLine_i), hProfileNo(VLine_i)
                    ' hRes gets the entity's list index through G_P. hProfileNo gets the column
                    ' number that is about to be written.
                    hRes(VLine_i) = G_P(Item_) : G_V_Profile_i = G_V_Profile_i + 1 : hProfileNo(VLine_i) = G_V_Profile_i
                    ReDim Preserve ShapesArr(18, G_V_Profile_i)
                    ShapesArr(1, G_V_Profile_i) = X1.Clone : ShapesArr(2, G_V_Profile_i) = Y1.Clone : ShapesArr(3, G_V_Profile_i) = Z1.Clone
                    ShapesArr(4, G_V_Profile_i) = VX01.Clone : ShapesArr(5, G_V_Profile_i) = VY01.Clone : ShapesArr(6, G_V_Profile_i) = VZ01.Clone
                    ShapesArr(13, G_V_Profile_i) = LDNewX.Clone() : ShapesArr(14, G_V_Profile_i) = LDNewY.Clone()
                    ShapesArr(15, G_V_Profile_i) = LDNewZ.Clone()
                    ShapesArr(16, G_V_Profile_i) = 0
                    ShapesArr(17, G_V_Profile_i) = 0
                    ' In point-test mode no other entity is looked at once one closed entity
                    ' contains the point.
                    If FindProfileType = 1 Then
                        FindShapes = G_V_Profile_i : Exit Function
                    End If
                End If
            End If
        Next p01


        'Get Line Data
        ReDim dObj(Lines_Arc_Ell_)
        dObjEntsCount = 0 : Item_ = 0

        ' Every vertex of every line and polyline-type entity is registered by position, including
        ' entities already emitted as closed. The third time the same point turns up, three ends
        ' meet there and the call returns 0. ShapesArr, hRes and hProfileNo keep whatever was
        ' written before that.
        If bCheckForDouble = True Then
            ' ChkX and ChkY hold the points of one entity that are checked against the registry.
            Dim ChkX(2) As Double, ChkY(2) As Double
            ' X0 and Y0 hold the distinct points, Point_i how often each was met, and
            ' PointData_i(1..3, n) the entity indexes. Storage grows by 1000 points when full.
            ReDim X0(1000), Y0(1000), Point_i(1000), PointData_i(3, 1000)
            G_Point = 0 : bFoundTrue = False
            For Item_ = 1 To Lines_Arc_Ell_
                ' Only lines and polyline-type entities are registered. Points and anything tagged
                ' Ellipse_i, such as circles and ellipses, never add to a count.
                If SShape_Type(Item_) = ItemType.Line_i Or SShape_Type(Item_) = ItemType.Polyline_i Then
                    Vertices1 = SShape_Array(Item_)
                    If SShape_Type(Item_) = ItemType.Line_i Then
                        ' Zero-length lines are not registered.
                        If FnSamePoint(Vertices1(1), Vertices1(2), Vertices1(4), Vertices1(5)) = 1 Then Continue For
                    End If
                    If SShape_Type(Item_) = ItemType.Polyline_i Then
                        ' GetPolyLineV rebuilds X1, Y1 and Z1 from the entity's flat segment
                        ' array. When it returns False, the entity adds nothing to the registry.
                        If Me.GetPolyLineV(False, Vertices1, X1, Y1, Z1) = True Then
                            ' ReDim Preserve builds a new array, so shortening ChkX and ChkY below
                            ' leaves X1 and Y1 as they are.
                            UB = UBound(X1) : ChkX = X1 : ChkY = Y1
                            ' For a closed polyline the last point repeats the first. It is
                            ' dropped so that the shared corner counts once, not twice. The UB > 1
                            ' test keeps at least one point.
                            If oMath.FnSamePoint(X1(1), Y1(1), X1(UB), Y1(UB)) = 1 And UB > 1 Then
                                UB = UB - 1 : ReDim Preserve ChkX(UB), ChkY(UB)
                            End If
                        Else
                            Continue For
                        End If
                    Else
                        ' A line contributes its two endpoints only.
                        UB = 2 : ReDim ChkX(UB), ChkY(UB)
                        ChkX(1) = Vertices1(1) : ChkY(1) = Vertices1(2)
                        ChkX(2) = Vertices1(4) : ChkY(2) = Vertices1(5)
                    End If
                    For p03 = 1 To UB
                        bFoundTrue = False
                        ' Each point is compared with every distinct point found so far. The work
                        ' therefore grows with the square of the vertex count.
                        For p04 = 1 To G_Point
                            If FnSamePoint(X0(p04), Y0(p04), ChkX(p03), ChkY(p03)) = 1 Then
                                ' Example: three lines that all end at (0, 0). The first registers
                                ' the point with count 1, the second raises it to 2 and the third
                                ' to 3, and the call returns 0. A closed polyline corner shared
                                ' with one line reaches only 2.
                                bFoundTrue = True : Point_i(p04) = Point_i(p04) + 1 : PointData_i(Point_i(p04), p04) = G_P(Item_)
                                ' A count of 3 always aborts, so PointData_i never needs more than
                                ' three rows per point. This holds even if all three hits come
                                ' from one entity.
                                If Point_i(p04) > 2 Then
                                    Dim AA(3) As Integer
                                    For T1 = 1 To 3
                                        AA(T1) = PointData_i(T1, p04)
                                    Next
                                    If AA(1) = AA(2) And AA(1) = AA(3) Then
                                        ReDim Preserve AA(1)
                                    End If
                                    FindShapes = 0 : Exit Function
                                End If
                            End If
                        Next
                        ' When no match is found, the point is added as a new distinct entry with
                        ' a count of 1.
                        If bFoundTrue = False Then
                            G_Point = G_Point + 1
                            ' The registry grows 1000 points at a time, so most calls never resize
                            ' it.
                            If G_Point > UBound(X0) Then
                                ReDim Preserve X0(UBound(X0) + 1000), Y0(UBound(Y0) + 1000), Point_i(UBound(Point_i) + 1000), PointData_i(3, UBound(Point_i) + 1000)
                            End If
                            X0(G_Point) = ChkX(p03) : Y0(G_Point) = ChkY(p03)
                            Point_i(G_Point) = 1 : PointData_i(1, G_Point) = G_P(Item_)
                        End If
                    Next
                End If
            Next Item_
        End If

        Dim LinearPath_ As LinearPath
        Dim CompositeCurve_ As CompositeCurve
        Dim Curve_ As Curve
        Dim EllipticalArc_ As EllipticalArc
        Dim Arc_ As Arc

        ' The second pass applies the same selection filter in the same order. Item_ and G_P
        ' therefore get the same values as in the first pass.
        Item_ = 0
        ' The second pass builds one chain record per open entity. Each record holds its endpoints
        ' P1 and P2, and an entHandles list that starts with that one entity.
        For p01 = 0 To EntitiesList.Count - 1
            Ent = EntitiesList.Item(p01)
            If Ent.Selected = True Then
                Item_ = Item_ + 1 : G_P(Item_) = p01
                ' Entities already emitted as closed are not chained again.
                If Selected(Item_) = True Then Continue For
                ' A line's record is rebuilt from the entity, but its SShape_Array entry is not
                ' replaced here. The chain walk later reads the first-pass segment.
                If TypeOf Ent Is Line Then
                    SShape_Type(Item_) = ItemType.Line_i
                    ' Records are 1-based. bChangeDirection(k) = True means entity k is traversed
                    ' from its end to its start.
                    dObjEntsCount += 1 : ReDim dObj(dObjEntsCount).entHandles(1), dObj(dObjEntsCount).ArcRadius(1), dObj(dObjEntsCount).bChangeDirection(1)

                    dObj(dObjEntsCount).entHandles(1) = G_P(Item_)
                    ReDim ALX(6) : Line_ = Ent
                    ALX(1) = Line_.StartPoint.X : ALX(2) = Line_.StartPoint.Y : ALX(3) = Line_.StartPoint.Z
                    ALX(4) = Line_.EndPoint.X : ALX(5) = Line_.EndPoint.Y : ALX(6) = Line_.EndPoint.Z
                    GetWorkingPlaneXYZ(ALX(1), ALX(2), ALX(3))
                    GetWorkingPlaneXYZ(ALX(4), ALX(5), ALX(6))
                    dObj(dObjEntsCount).P1.X = ALX(1) : dObj(dObjEntsCount).P1.Y = ALX(2) : dObj(dObjEntsCount).P1.z = ALX(3)
                    dObj(dObjEntsCount).P2.X = ALX(4) : dObj(dObjEntsCount).P2.Y = ALX(5) : dObj(dObjEntsCount).P2.z = ALX(6)
                    ' bExist marks the record as still live for merging and output. Points counts
                    ' its vertices, so a line has 2.
                    dObj(dObjEntsCount).bExist = True : dObj(dObjEntsCount).bChangeDirection(1) = False : dObj(dObjEntsCount).Points = 2

                    ReDim X1(2), Y1(2), Z1(2)
                    X1(1) = ALX(1)
                    Y1(1) = ALX(2) : Z1(1) = ALX(3)
                    X1(2) = ALX(4)
                    Y1(2) = ALX(5) : Z1(2) = ALX(6)

                ElseIf TypeOf Ent Is Entities.Point Then
                ElseIf TypeOf Ent Is EllipticalArc Then
                    SShape_Type(Item_) = ItemType.Polyline_i
                    EllipticalArc_ = Ent
                    P1 = EllipticalArc_.StartPoint : P2 = EllipticalArc_.EndPoint
                    ReDim X1(EllipticalArc_.Vertices.Count), Y1(EllipticalArc_.Vertices.Count), Z1(EllipticalArc_.Vertices.Count)
                    For p02 = 1 To EllipticalArc_.Vertices.Count
                        X1(p02) = EllipticalArc_.Vertices(p02 - 1).X
                        Y1(p02) = EllipticalArc_.Vertices(p02 - 1).Y
                        Z1(p02) = EllipticalArc_.Vertices(p02 - 1).Z
                        GetWorkingPlaneXYZ(X1(p02), Y1(p02), Z1(p02))
                    Next
                    ' P1 is the entity's first vertex and P2 its last, both in working-plane
                    ' coordinates. Merging compares only these two ends.
                    dObjEntsCount += 1 : ReDim dObj(dObjEntsCount).entHandles(1), dObj(dObjEntsCount).ArcRadius(1), dObj(dObjEntsCount).bChangeDirection(1)
                    dObj(dObjEntsCount).entHandles(1) = G_P(Item_) : dObj(dObjEntsCount).bChangeDirection(1) = False
                    dObj(dObjEntsCount).P1.X = X1(1) : dObj(dObjEntsCount).P1.Y = Y1(1) : dObj(dObjEntsCount).P1.z = Z1(1)
                    dObj(dObjEntsCount).P2.X = X1(UboundDblX(X1)) : dObj(dObjEntsCount).P2.Y = Y1(UboundDblX(Y1)) : dObj(dObjEntsCount).P2.z = Z1(UboundDblX(Z1))
                    ' Points is the vertex count. The merge step uses it to keep a running total
                    ' for the joined chain.
                    dObj(dObjEntsCount).bExist = True : dObj(dObjEntsCount).Points = UboundDblX(X1)
                    ReDim ALX((UboundDblX(X1) - 1) * 6 + 1)
                    ReDim ALX((UboundDblX(X1) - 1) * 6 + 1)
                    G = 0
                    For p02 = 1 To UboundDblX(X1) - 1
                        ALX(G + 1) = X1(p02) : ALX(G + 2) = Y1(p02) : ALX(G + 3) = Z1(p02)
                        ALX(G + 4) = X1(p02 + 1) : ALX(G + 5) = Y1(p02 + 1) : ALX(G + 6) = Z1(p02 + 1)
                        G = G + 6
                    Next
                    ' The segment array is rebuilt from the same vertices with the same layout as
                    ' in the first pass.
                    SShape_Array(Item_) = ALX

                ElseIf TypeOf Ent Is Curve Then
                    SShape_Type(Item_) = ItemType.Polyline_i
                    Curve_ = Ent
                    P1 = Curve_.StartPoint : P2 = Curve_.EndPoint
                    ReDim X1(Curve_.Vertices.Count), Y1(Curve_.Vertices.Count), Z1(Curve_.Vertices.Count)
                    For p02 = 1 To Curve_.Vertices.Count
                        X1(p02) = Curve_.Vertices(p02 - 1).X
                        Y1(p02) = Curve_.Vertices(p02 - 1).Y
                        Z1(p02) = Curve_.Vertices(p02 - 1).Z
                        GetWorkingPlaneXYZ(X1(p02), Y1(p02), Z1(p02))
                    Next
                    dObjEntsCount += 1 : ReDim dObj(dObjEntsCount).entHandles(1), dObj(dObjEntsCount).ArcRadius(1), dObj(dObjEntsCount).bChangeDirection(1)
                    dObj(dObjEntsCount).entHandles(1) = G_P(Item_) : dObj(dObjEntsCount).bChangeDirection(1) = False
                    dObj(dObjEntsCount).P1.X = X1(1) : dObj(dObjEntsCount).P1.Y = Y1(1) : dObj(dObjEntsCount).P1.z = Z1(1)
                    dObj(dObjEntsCount).P2.X = X1(UboundDblX(X1)) : dObj(dObjEntsCount).P2.Y = Y1(UboundDblX(Y1)) : dObj(dObjEntsCount).P2.z = Z1(UboundDblX(Z1))
                    ' Every curve-type record starts with one handle, one ArcRadius slot and one
                    ' direction flag. These three arrays always grow together when records are
                    ' merged.
                    dObj(dObjEntsCount).bExist = True : dObj(dObjEntsCount).Points = UboundDblX(X1)
                    ReDim ALX((UboundDblX(X1) - 1) * 6 + 1)
                    G = 0
                    For p02 = 1 To UboundDblX(X1) - 1
                        ALX(G + 1) = X1(p02) : ALX(G + 2) = Y1(p02) : ALX(G + 3) = Z1(p02)
                        ALX(G + 4) = X1(p02 + 1) : ALX(G + 5) = Y1(p02 + 1) : ALX(G + 6) = Z1(p02 + 1)
                        G = G + 6
                    Next
                    SShape_Array(Item_) = ALX
                ElseIf TypeOf Ent Is CompositeCurve Then
                    SShape_Type(Item_) = ItemType.Polyline_i
                    CompositeCurve_ = Ent
                    P1 = CompositeCurve_.StartPoint : P2 = CompositeCurve_.EndPoint
                    ReDim X1(CompositeCurve_.Vertices.Count), Y1(CompositeCurve_.Vertices.Count), Z1(CompositeCurve_.Vertices.Count)
                    For p02 = 1 To CompositeCurve_.Vertices.Count
                        X1(p02) = CompositeCurve_.Vertices(p02 - 1).X
                        Y1(p02) = CompositeCurve_.Vertices(p02 - 1).Y
                        Z1(p02) = CompositeCurve_.Vertices(p02 - 1).Z
                        GetWorkingPlaneXYZ(X1(p02), Y1(p02), Z1(p02))
                    Next
                    dObjEntsCount += 1 : ReDim dObj(dObjEntsCount).entHandles(1), dObj(dObjEntsCount).ArcRadius(1), dObj(dObjEntsCount).bChangeDirection(1)
                    dObj(dObjEntsCount).entHandles(1) = G_P(Item_) : dObj(dObjEntsCount).bChangeDirection(1) = False
                    dObj(dObjEntsCount).P1.X = X1(1) : dObj(dObjEntsCount).P1.Y = Y1(1) : dObj(dObjEntsCount).P1.z = Z1(1)
                    dObj(dObjEntsCount).P2.X = X1(UboundDblX(X1)) : dObj(dObjEntsCount).P2.Y = Y1(UboundDblX(Y1)) : dObj(dObjEntsCount).P2.z = Z1(UboundDblX(Z1))
                    dObj(dObjEntsCount).bExist = True : dObj(dObjEntsCount).Points = UboundDblX(X1)
                    ReDim ALX((UboundDblX(X1) - 1) * 6 + 1)
                    G = 0
                    For p02 = 1 To UboundDblX(X1) - 1
                        ALX(G + 1) = X1(p02) : ALX(G + 2) = Y1(p02) : ALX(G + 3) = Z1(p02)
                        ALX(G + 4) = X1(p02 + 1) : ALX(G + 5) = Y1(p02 + 1) : ALX(G + 6) = Z1(p02 + 1)
                        G = G + 6
                    Next
                    SShape_Array(Item_) = ALX

                ElseIf TypeOf Ent Is Arc Then
                    SShape_Type(Item_) = ItemType.Polyline_i
                    Arc_ = Ent
                    P1 = Arc_.StartPoint : P2 = Arc_.EndPoint : Dim PC As Point3D, Rad As Double
                    PC = Arc_.Center : Rad = Arc_.Radius
                    ReDim X1(Arc_.Vertices.Count), Y1(Arc_.Vertices.Count), Z1(Arc_.Vertices.Count)
                    ' An arc with 3 or fewer vertices gets no record here either, so it never
                    ' joins a chain.
                    If Arc_.Vertices.Count > 3 Then
                        For p02 = 1 To Arc_.Vertices.Count
                            X1(p02) = Arc_.Vertices(p02 - 1).X
                            Y1(p02) = Arc_.Vertices(p02 - 1).Y
                            Z1(p02) = Arc_.Vertices(p02 - 1).Z
                            GetWorkingPlaneXYZ(X1(p02), Y1(p02), Z1(p02))
                        Next
                        dObjEntsCount += 1 : ReDim dObj(dObjEntsCount).entHandles(1), dObj(dObjEntsCount).ArcRadius(1), dObj(dObjEntsCount).bChangeDirection(1)
                        dObj(dObjEntsCount).entHandles(1) = G_P(Item_)
                        dObj(dObjEntsCount).bChangeDirection(1) = False : dObj(dObjEntsCount).P1.X = X1(1)
                        dObj(dObjEntsCount).P1.Y = Y1(1) : dObj(dObjEntsCount).P1.z = Z1(1)
                        dObj(dObjEntsCount).P2.X = X1(UboundDblX(X1)) : dObj(dObjEntsCount).P2.Y = Y1(UboundDblX(Y1))
                        dObj(dObjEntsCount).P2.z = Z1(UboundDblX(Z1))
                        dObj(dObjEntsCount).bExist = True : dObj(dObjEntsCount).Points = UboundDblX(X1)
                        ReDim ALX((UboundDblX(X1) - 1) * 6 + 1)
                        G = 0
                        For p02 = 1 To UboundDblX(X1) - 1
                            ALX(G + 1) = X1(p02) : ALX(G + 2) = Y1(p02) : ALX(G + 3) = Z1(p02)
                            ALX(G + 4) = X1(p02 + 1) : ALX(G + 5) = Y1(p02 + 1) : ALX(G + 6) = Z1(p02 + 1)
                            G = G + 6
                        Next
                        SShape_Array(Item_) = ALX

                    End If
                ElseIf TypeOf Ent Is LinearPath Then
                    LinearPath_ = Ent
                    ' A two-vertex path is chained as a line. Its stored segment data is the
                    ' single segment from the first pass.
                    If LinearPath_.Vertices.Count = 2 Then
                        SShape_Type(Item_) = ItemType.Line_i
                        ' A two-vertex path gets the same record shape as a line: two points and
                        ' one handle.
                        dObjEntsCount += 1 : ReDim dObj(dObjEntsCount).entHandles(1), dObj(dObjEntsCount).ArcRadius(1), dObj(dObjEntsCount).bChangeDirection(1)
                        dObj(dObjEntsCount).entHandles(1) = G_P(Item_)
                        ReDim X1(LinearPath_.Vertices.Count), Y1(LinearPath_.Vertices.Count), Z1(LinearPath_.Vertices.Count)
                        For p02 = 1 To LinearPath_.Vertices.Count
                            X1(p02) = LinearPath_.Vertices(p02 - 1).X
                            Y1(p02) = LinearPath_.Vertices(p02 - 1).Y
                            Z1(p02) = LinearPath_.Vertices(p02 - 1).Z
                            GetWorkingPlaneXYZ(X1(p02), Y1(p02), Z1(p02))
                        Next
                        dObj(dObjEntsCount).P1.X = X1(1) : dObj(dObjEntsCount).P1.Y = Y1(1) : dObj(dObjEntsCount).P1.z = Z1(1)
                        dObj(dObjEntsCount).P2.X = X1(2) : dObj(dObjEntsCount).P2.Y = Y1(2) : dObj(dObjEntsCount).P2.z = Z1(2)
                        dObj(dObjEntsCount).bExist = True : dObj(dObjEntsCount).bChangeDirection(1) = False : dObj(dObjEntsCount).Points = 2
                    Else
                        ' A path with more vertices is tagged as a polyline. Its segment array
                        ' from the first pass stays in SShape_Array.
                        SShape_Type(Item_) = ItemType.Polyline_i
                        ReDim X1(LinearPath_.Vertices.Count), Y1(LinearPath_.Vertices.Count), Z1(LinearPath_.Vertices.Count)
                        For p02 = 1 To LinearPath_.Vertices.Count
                            X1(p02) = LinearPath_.Vertices(p02 - 1).X
                            Y1(p02) = LinearPath_.Vertices(p02 - 1).Y
                            Z1(p02) = LinearPath_.Vertices(p02 - 1).Z
                            GetWorkingPlaneXYZ(X1(p02), Y1(p02), Z1(p02))
                        Next
                        ' A closed path gets no chain record.
                        If Not (X1(1) = X1(UboundDblX(X1)) And Y1(1) = Y1(UboundDblX(Y1))) Then
                            dObjEntsCount += 1 : ReDim dObj(dObjEntsCount).entHandles(1), dObj(dObjEntsCount).ArcRadius(1), dObj(dObjEntsCount).bChangeDirection(1)
                            dObj(dObjEntsCount).entHandles(1) = G_P(Item_) : dObj(dObjEntsCount).bChangeDirection(1) = False
                            dObj(dObjEntsCount).P1.X = X1(1) : dObj(dObjEntsCount).P1.Y = Y1(1) : dObj(dObjEntsCount).P1.z = Z1(1)
                            dObj(dObjEntsCount).P2.X = X1(UboundDblX(X1)) : dObj(dObjEntsCount).P2.Y = Y1(UboundDblX(Y1)) : dObj(dObjEntsCount).P2.z = Z1(UboundDblX(Z1))
                            dObj(dObjEntsCount).bExist = True : dObj(dObjEntsCount).Points = UboundDblX(X1)
                        End If
                    End If
                End If
            End If
        Next p01

        ' With no open records, nothing is chained and the count from the first pass is returned.
        If dObjEntsCount <> 0 Then
            ' A single open entity is emitted at once as an open profile (row 16 = 1). It skips
            ' the merge and the self-crossing test, and returns whatever FindProfileType is. X1,
            ' Y1 and Z1 are rebuilt from that entity's stored segment data.
            If dObjEntsCount = 1 Then
                ' Each record still holds exactly one handle at this point, so this test passes
                ' for the single record.
                If UBound(dObj(1).entHandles) = 1 Then
                    ' The stored segment array is found by searching G_P for the entity index held
                    ' in the record.
                    For T1 = 1 To Lines_Arc_Ell_
                        If G_P(T1) = dObj(1).entHandles(1) Then
                            Vertices1 = SShape_Array(T1)
                            ' Fewer than 13 slots means at most one segment. Two vertices give (2
                            ' - 1) * 6 + 1 = 7 slots, and three give 13. Such data is read as one
                            ' start point and one end point.
                            If SShape_Type(T1) = ItemType.Line_i OrElse UboundDblX(Vertices1) < 13 Then
                                ReDim X1(2), Y1(2), Z1(2)
                                X1(1) = Vertices1(1) : Y1(1) = Vertices1(2) : Z1(1) = Vertices1(3)
                                X1(2) = Vertices1(4) : Y1(2) = Vertices1(5) : Z1(2) = Vertices1(6)
                            Else
                                Me.GetPolyLineV(False, Vertices1, X1, Y1, Z1)
                            End If
                            Exit For
                        End If
                    Next
                    LDNewX = X1.Clone : LDNewY = Y1.Clone : LDNewZ = Z1.Clone
                    ReDim VX01(UboundDblX(X1)), VY01(UboundDblX(X1)), VZ01(UboundDblX(X1)) : ReDim InArc(UboundDblX(X1))
                    ' r keeps the old row count, so the new hRes rows are filled right after the
                    ' existing ones.
                    G_V_Profile_i = G_V_Profile_i + 1 : r = VLine_i : VLine_i = VLine_i + UBound(dObj(1).entHandles)
                    ReDim Preserve hRes(VLine_i), hProfileNo(VLine_i)
                    For T1 = 1 To UBound(dObj(1).entHandles)
                        hRes(r + T1) = dObj(1).entHandles(T1) : hProfileNo(r + T1) = G_V_Profile_i
                    Next
                    ReDim Preserve ShapesArr(18, G_V_Profile_i)
                    ShapesArr(1, G_V_Profile_i) = X1.Clone : ShapesArr(2, G_V_Profile_i) = Y1.Clone : ShapesArr(3, G_V_Profile_i) = Z1.Clone
                    ShapesArr(4, G_V_Profile_i) = VX01.Clone : ShapesArr(5, G_V_Profile_i) = VY01.Clone : ShapesArr(6, G_V_Profile_i) = VZ01.Clone
                    ShapesArr(13, G_V_Profile_i) = LDNewX.Clone : ShapesArr(14, G_V_Profile_i) = LDNewY.Clone : ShapesArr(15, G_V_Profile_i) = LDNewZ.Clone
                    ShapesArr(16, G_V_Profile_i) = 1 : ShapesArr(17, G_V_Profile_i) = 0
                    FindShapes = G_V_Profile_i : Exit Function
                End If
            End If
            ' After the trim, the upper bound of dObj equals the number of records actually built.
            ReDim Preserve dObj(dObjEntsCount)
            For Item_ = 1 To dObjEntsCount
                ' A single zero-length entity is dropped from chaining.
                If FnSamePoint(dObj(Item_).P1.X, dObj(Item_).P1.Y, dObj(Item_).P2.X, dObj(Item_).P2.Y) = 1 And dObj(Item_).Points <= 2 And UBound(dObj(Item_).entHandles) = 1 Then
                    dObj(Item_).bExist = False
                End If
            Next

' The merge restarts from the first record after every join, so joins may happen in any order. A
' record whose own ends already meet is never extended again. Points adds both counts minus the
' shared vertex: 3 + 4 - 1 = 6.
MergeAgain:
            ' The outer record is always the earlier one and absorbs the later one. Surviving
            ' chains therefore collect in the lowest-numbered records.
            For Item_ = 1 To dObjEntsCount - 1
                If dObj(Item_).bExist And FnSamePoint(dObj(Item_).P1.X, dObj(Item_).P1.Y, dObj(Item_).P2.X, dObj(Item_).P2.Y) = 0 Then
                    For p02 = Item_ + 1 To dObjEntsCount
                        If dObj(p02).bExist And FnSamePoint(dObj(p02).P1.X, dObj(p02).P1.Y, dObj(p02).P2.X, dObj(p02).P2.Y) = 0 Then
                            ' Only X and Y of P1 and P2 are updated on a join; Z keeps the value
                            ' from the record's first entity.
                            If FnSamePoint(dObj(Item_).P2.X, dObj(Item_).P2.Y, dObj(p02).P1.X, dObj(p02).P1.Y) = 1 Then
                                UB = UBound(dObj(Item_).entHandles)
                                ReDim Preserve dObj(Item_).entHandles(UB + UBound(dObj(p02).entHandles))
                                ReDim Preserve dObj(Item_).ArcRadius(UB + UBound(dObj(p02).entHandles))
                                ReDim Preserve dObj(Item_).bChangeDirection(UB + UBound(dObj(p02).entHandles))
                                For p03 = 1 To UBound(dObj(p02).entHandles)
                                    dObj(Item_).entHandles(UB + p03) = dObj(p02).entHandles(p03) : dObj(Item_).ArcRadius(UB + p03) = dObj(p02).ArcRadius(p03)
                                    dObj(Item_).bChangeDirection(UB + p03) = dObj(p02).bChangeDirection(p03)
                                Next
                                dObj(Item_).P2.X = dObj(p02).P2.X : dObj(Item_).P2.Y = dObj(p02).P2.Y
                                dObj(Item_).Points = dObj(Item_).Points + dObj(p02).Points - 1
                                dObj(p02).bExist = False : GoTo MergeAgain
                            ElseIf FnSamePoint(dObj(Item_).P2.X, dObj(Item_).P2.Y, dObj(p02).P2.X, dObj(p02).P2.Y) = 1 Then
                                UB = UBound(dObj(Item_).entHandles)
                                ReDim Preserve dObj(Item_).entHandles(UB + UBound(dObj(p02).entHandles))
                                ReDim Preserve dObj(Item_).ArcRadius(UB + UBound(dObj(p02).entHandles))
                                ReDim Preserve dObj(Item_).bChangeDirection(UB + UBound(dObj(p02).entHandles))
                                For p03 = 1 To UBound(dObj(p02).entHandles)
                                    dObj(Item_).entHandles(UB + p03) = dObj(p02).entHandles(p03) : dObj(Item_).ArcRadius(UB + p03) = dObj(p02).ArcRadius(p03)
                                    dObj(Item_).bChangeDirection(UB + p03) = Not (dObj(p02).bChangeDirection(p03))
                                Next
                                dObj(Item_).P2.X = dObj(p02).P1.X : dObj(Item_).P2.Y = dObj(p02).P1.Y
                                dObj(Item_).Points = dObj(Item_).Points + dObj(p02).Points - 1
                                dObj(p02).bExist = False : GoTo MergeAgain
                            ElseIf FnSamePoint(dObj(Item_).P1.X, dObj(Item_).P1.Y, dObj(p02).P1.X, dObj(p02).P1.Y) = 1 Then
                                UB = UBound(dObj(Item_).entHandles)
                                ReDim Preserve dObj(Item_).entHandles(UB + UBound(dObj(p02).entHandles))
                                ReDim Preserve dObj(Item_).ArcRadius(UB + UBound(dObj(p02).entHandles))
                                ReDim Preserve dObj(Item_).bChangeDirection(UB + UBound(dObj(p02).entHandles))
                                For p03 = 1 To UBound(dObj(p02).entHandles)
                                    dObj(Item_).entHandles(UB + p03) = dObj(p02).entHandles(p03) : dObj(Item_).ArcRadius(UB + p03) = dObj(p02).ArcRadius(p03)
                                    dObj(Item_).bChangeDirection(UB + p03) = Not dObj(p02).bChangeDirection(p03)
                                Next
                                dObj(Item_).P1.X = dObj(p02).P2.X : dObj(Item_).P1.Y = dObj(p02).P2.Y
                                dObj(Item_).Points = dObj(Item_).Points + dObj(p02).Points - 1
                                dObj(p02).bExist = False : GoTo MergeAgain
                            ElseIf FnSamePoint(dObj(Item_).P1.X, dObj(Item_).P1.Y, dObj(p02).P2.X, dObj(p02).P2.Y) = 1 Then
                                UB = UBound(dObj(Item_).entHandles)
                                ReDim Preserve dObj(Item_).entHandles(UB + UBound(dObj(p02).entHandles))
                                ReDim Preserve dObj(Item_).ArcRadius(UB + UBound(dObj(p02).entHandles))
                                ReDim Preserve dObj(Item_).bChangeDirection(UB + UBound(dObj(p02).entHandles))
                                For p03 = 1 To UBound(dObj(p02).entHandles)
                                    dObj(Item_).entHandles(UB + p03) = dObj(p02).entHandles(p03) : dObj(Item_).ArcRadius(UB + p03) = dObj(p02).ArcRadius(p03)
                                    dObj(Item_).bChangeDirection(UB + p03) = dObj(p02).bChangeDirection(p03)
                                Next
                                dObj(Item_).P1.X = dObj(p02).P1.X : dObj(Item_).P1.Y = dObj(p02).P1.Y
                                dObj(Item_).Points = dObj(Item_).Points + dObj(p02).Points - 1
                                dObj(p02).bExist = False : GoTo MergeAgain
                            End If
                        End If
                    Next
                End If
            Next

            ' Each record that is still live is walked into one candidate outline, in record
            ' order.
            For Item_ = 1 To dObjEntsCount
                If dObj(Item_).bExist = True Then
                    ' The lists are reset to upper bound 0, so the first vertex added lands at
                    ' index 1.
                    ReDim X1(0), Y1(0), Z1(0), VX01(0), VY01(0), VZ01(0)
                    ReDim PointInArc(0)
                    ReDim LNewX(0), LNewY(0), LNewZ(0), VNewX(0), VNewY(0), VNewZ(0)
                    ' bSArc gets one flag per handle in this record. It is what ends the restart
                    ' loop.
                    ReDim SArc(0), bSArc(UBound(dObj(Item_).entHandles))
                    PointsCount = 0 : arcAngle = 0
' After each entity is attached, control jumps back here and the scan restarts at ER = 1. Entities
' are thus joined in whatever order connects to either end of the growing chain. bSArc(ER) marks
' an entity as used, so each restart attaches one more. An entity that touches neither end is left
' out.
End_:               For ER = 1 To UBound(dObj(Item_).entHandles)
                        ' T1 searches the selection ordinals for the one whose list index equals
                        ' this handle, to reach its stored type and segment array.
                        For T1 = 1 To Lines_Arc_Ell_ 'Find Line...
                            If dObj(Item_).entHandles(ER) = G_P(T1) And bSArc(ER) = False Then
                                Vertices1 = SShape_Array(T1)

                                ' Two-point pieces are added point by point at either end of the
                                ' growing list.
                                If SShape_Type(T1) = ItemType.Line_i OrElse (SShape_Type(T1) = ItemType.Polyline_i AndAlso UboundDblX(Vertices1) = 6) Then
                                    If dObj(Item_).bChangeDirection(ER) = True Then
                                        ' Vertices1 refers to the same array as SShape_Array(T1).
                                        ' The swap is therefore written back into the stored
                                        ' segment.
                                        SwapLines(Vertices1(1), Vertices1(2), Vertices1(3), Vertices1(4), Vertices1(5), Vertices1(6))
                                    End If
                                    ' The first piece of the chain gives both of its points, in
                                    ' stored order.
                                    If PointsCount = 0 Then
                                        bSArc(ER) = True
                                        ReDim Preserve X1(UboundDblX(X1) + 1), Y1(UboundDblX(Y1) + 1), Z1(UboundDblX(Z1) + 1), VX01(UboundDblX(VX01) + 1), VY01(UboundDblX(VY01) + 1), VZ01(UboundDblX(VZ01) + 1), PointInArc(UBound(PointInArc) + 1)
                                        X1(UboundDblX(X1)) = Vertices1(1) : Y1(UboundDblX(Y1)) = Vertices1(2) : Z1(UboundDblX(Z1)) = Vertices1(3)
                                        ReDim Preserve X1(UboundDblX(X1) + 1), Y1(UboundDblX(Y1) + 1), Z1(UboundDblX(Z1) + 1), VX01(UboundDblX(VX01) + 1), VY01(UboundDblX(VY01) + 1), VZ01(UboundDblX(VZ01) + 1), PointInArc(UBound(PointInArc) + 1)
                                        X1(UboundDblX(X1)) = Vertices1(4) : Y1(UboundDblX(Y1)) = Vertices1(5) : Z1(UboundDblX(Z1)) = Vertices1(6)
                                        PointsCount = 2
                                    ElseIf FnSamePoint(X1(UboundDblX(X1)), Y1(UboundDblX(Y1)), Vertices1(1), Vertices1(2)) = 1 Then
                                        PointsCount = PointsCount + 1
                                        bSArc(ER) = True
                                        ReDim Preserve X1(UboundDblX(X1) + 1), Y1(UboundDblX(Y1) + 1), Z1(UboundDblX(Z1) + 1), VX01(UboundDblX(VX01) + 1), VY01(UboundDblX(VY01) + 1), VZ01(UboundDblX(VZ01) + 1), PointInArc(UBound(PointInArc) + 1)
                                        X1(UboundDblX(X1)) = Vertices1(4) : Y1(UboundDblX(Y1)) = Vertices1(5) : Z1(UboundDblX(Z1)) = Vertices1(6)
                                    ElseIf FnSamePoint(X1(UboundDblX(X1)), Y1(UboundDblX(Y1)), Vertices1(4), Vertices1(5)) = 1 Then
                                        PointsCount = PointsCount + 1
                                        bSArc(ER) = True
                                        ReDim Preserve X1(UboundDblX(X1) + 1), Y1(UboundDblX(Y1) + 1), Z1(UboundDblX(Z1) + 1), VX01(UboundDblX(VX01) + 1), VY01(UboundDblX(VY01) + 1), VZ01(UboundDblX(VZ01) + 1), PointInArc(UBound(PointInArc) + 1)
                                        X1(UboundDblX(X1)) = Vertices1(1) : Y1(UboundDblX(Y1)) = Vertices1(2) : Z1(UboundDblX(Z1)) = Vertices1(3)
                                    ElseIf FnSamePoint(X1(1), Y1(1), Vertices1(1), Vertices1(2)) = 1 Then
                                        PointsCount = PointsCount + 1
                                        bSArc(ER) = True
                                        ReDim Preserve X1(UboundDblX(X1) + 1), Y1(UboundDblX(Y1) + 1), Z1(UboundDblX(Z1) + 1), VX01(UboundDblX(VX01) + 1), VY01(UboundDblX(VY01) + 1), VZ01(UboundDblX(VZ01) + 1), PointInArc(UBound(PointInArc) + 1)
                                        X1(UboundDblX(X1)) = Vertices1(4) : Y1(UboundDblX(Y1)) = Vertices1(5) : Z1(UboundDblX(Z1)) = Vertices1(6)
                                        For p01 = UboundDblX(X1) To 2 Step -1
                                            Swap(X1(p01), X1(p01 - 1)) : Swap(Y1(p01), Y1(p01 - 1)) : Swap(Z1(p01), Z1(p01 - 1))
                                            Swap(VX01(p01), VX01(p01 - 1)) : Swap(VY01(p01), VY01(p01 - 1)) : Swap(VZ01(p01), VZ01(p01 - 1))
                                            Swap(VZ01(p01), VZ01(p01 - 1)) : Swap(PointInArc(p01), PointInArc(p01 - 1))
                                        Next
                                    ElseIf FnSamePoint(X1(1), Y1(1), Vertices1(4), Vertices1(5)) = 1 Then
                                        PointsCount = PointsCount + 1
                                        bSArc(ER) = True
                                        ReDim Preserve X1(UboundDblX(X1) + 1), Y1(UboundDblX(Y1) + 1), Z1(UboundDblX(Z1) + 1), VX01(UboundDblX(VX01) + 1), VY01(UboundDblX(VY01) + 1), VZ01(UboundDblX(VZ01) + 1), PointInArc(UBound(PointInArc) + 1)
                                        X1(UboundDblX(X1)) = Vertices1(1) : Y1(UboundDblX(Y1)) = Vertices1(2) : Z1(UboundDblX(Z1)) = Vertices1(3)
                                        For p01 = UboundDblX(X1) To 2 Step -1
                                            Swap(X1(p01), X1(p01 - 1)) : Swap(Y1(p01), Y1(p01 - 1)) : Swap(Z1(p01), Z1(p01 - 1))
                                            Swap(VX01(p01), VX01(p01 - 1)) : Swap(VY01(p01), VY01(p01 - 1)) : Swap(VZ01(p01), VZ01(p01 - 1))
                                            Swap(VZ01(p01), VZ01(p01 - 1)) : Swap(PointInArc(p01), PointInArc(p01 - 1))
                                        Next
                                    End If
                                    ' Any attachment restarts the handle scan. If no two-point
                                    ' piece fits, the scan moves on, and the piece is left out of
                                    ' the outline.
                                    If bSArc(ER) = True Then GoTo End_
                                ElseIf SShape_Type(T1) = ItemType.Polyline_i Then
                                    ' GetPolyLineV fills LNewX, LNewY and LNewZ with the
                                    ' polyline's points, taking the record's direction flag for
                                    ' this entity.
                                    If GetPolyLineV(dObj(Item_).bChangeDirection(ER), Vertices1, LNewX, LNewY, LNewZ) = True Then
                                        If dObj(Item_).bChangeDirection(ER) = True Then
                                            ReverceVertices(LNewX, LNewY, LNewZ, VNewX, VNewY, VNewZ)
                                        End If
                                        ' The first polyline of a chain is copied whole, with no
                                        ' shared point to skip.
                                        If PointsCount = 0 Then
                                            bSArc(ER) = True
                                            r = UboundDblX(X1)
                                            ' The list grows by the polyline's point count, and
                                            ' its points are copied after the current last index.
                                            ReDim Preserve X1(UboundDblX(X1) + UboundDblX(LNewX)), Y1(UboundDblX(Y1) + UboundDblX(LNewX)), Z1(UboundDblX(Z1) + UboundDblX(LNewX)), VX01(UboundDblX(VX01) + UboundDblX(LNewX)), VY01(UboundDblX(VY01) + UboundDblX(LNewX)), VZ01(UboundDblX(VZ01) + UboundDblX(LNewX)), PointInArc(UBound(PointInArc) + UboundDblX(LNewX))
                                            For p02 = 1 To UboundDblX(LNewX)
                                                PointsCount = PointsCount + 1
                                                X1(r + p02) = LNewX(p02) : Y1(r + p02) = LNewY(p02) : Z1(r + p02) = LNewZ(p02)
                                            Next
                                        ElseIf FnSamePoint(X1(UboundDblX(X1)), Y1(UboundDblX(Y1)), LNewX(1), LNewY(1)) = 1 Then
                                            bSArc(ER) = True
                                            r = UboundDblX(X1)
                                            K = UboundDblX(LNewX)
                                            ' A polyline of K points joined at the chain's end
                                            ' adds K - 1 points, because the shared point is
                                            ' stored once. With r = 5 and K = 4 the new upper
                                            ' bound is 8.
                                            ReDim Preserve X1(r + K - 1), Y1(r + K - 1), Z1(r + K - 1), VX01(r + K - 1), VY01(r + K - 1), VZ01(r + K - 1), PointInArc(r + K - 1)
                                            For p02 = 2 To K
                                                r = r + 1
                                                X1(r) = LNewX(p02) : Y1(r) = LNewY(p02) : Z1(r) = LNewZ(p02)
                                            Next
                                            PointsCount = r
                                        ElseIf FnSamePoint(X1(UboundDblX(X1)), Y1(UboundDblX(Y1)), LNewX(UboundDblX(LNewX)), LNewY(UboundDblX(LNewY))) = 1 Then
                                            bSArc(ER) = True
                                            r = UboundDblX(X1)
                                            K = UboundDblX(LNewX)
                                            ReDim Preserve X1(r + K - 1), Y1(r + K - 1), Z1(r + K - 1), VX01(r + K - 1), VY01(r + K - 1), VZ01(r + K - 1), PointInArc(r + K - 1)
                                            ' The polyline meets the chain with its last point, so
                                            ' it is copied from its second-to-last point back to
                                            ' its first.
                                            For p02 = K - 1 To 1 Step -1
                                                r = r + 1
                                                X1(r) = LNewX(p02) : Y1(r) = LNewY(p02) : Z1(r) = LNewZ(p02)
                                            Next
                                            PointsCount = r
                                        ElseIf FnSamePoint(X1(1), Y1(1), LNewX(1), LNewY(1)) = 1 Or FnSamePoint(X1(1), Y1(1), LNewX(UboundDblX(LNewX)), LNewY(UboundDblX(LNewY))) = 1 Then
                                            ReverceVertices(X1, Y1, Z1, VX01, VY01, VZ01)
                                            ' After the reversal the old first point is the last
                                            ' one, so one of these two branches always matches the
                                            ' end that was found.
                                            If FnSamePoint(X1(UboundDblX(X1)), Y1(UboundDblX(Y1)), LNewX(1), LNewY(1)) = 1 Then
                                                bSArc(ER) = True
                                                r = UboundDblX(X1)
                                                K = UboundDblX(LNewX)
                                                ReDim Preserve X1(r + K - 1), Y1(r + K - 1), Z1(r + K - 1), VX01(r + K - 1), VY01(r + K - 1), VZ01(r + K - 1), PointInArc(r + K - 1)
                                                For p02 = 2 To K
                                                    r = r + 1
                                                    X1(r) = LNewX(p02) : Y1(r) = LNewY(p02) : Z1(r) = LNewZ(p02)
                                                Next
                                                PointsCount = r
                                            ElseIf FnSamePoint(X1(UboundDblX(X1)), Y1(UboundDblX(Y1)), LNewX(UboundDblX(LNewX)), LNewY(UboundDblX(LNewY))) = 1 Then
                                                bSArc(ER) = True
                                                r = UboundDblX(X1)
                                                K = UboundDblX(LNewX)
                                                ReDim Preserve X1(r + K - 1), Y1(r + K - 1), Z1(r + K - 1), VX01(r + K - 1), VY01(r + K - 1), VZ01(r + K - 1), PointInArc(r + K - 1)
                                                For p02 = K - 1 To 1 Step -1
                                                    r = r + 1
                                                    X1(r) = LNewX(p02) : Y1(r) = LNewY(p02) : Z1(r) = LNewZ(p02)
                                                Next
                                                PointsCount = r
                                            End If
                                        End If
                                        ' A polyline that touches neither end of the chain is
                                        ' skipped this round. It may still attach after later
                                        ' pieces have moved the ends.
                                        If bSArc(ER) = True Then GoTo End_
                                    End If
                                End If
                            End If
                        Next
                    Next ER

                    ' An empty list means no piece of the record could be placed, and nothing is
                    ' written for it.
                    If UboundDblX(X1) > 0 Then
                        ' When the walk closes the loop, the repeated first point is trimmed so
                        ' the outline stores each corner once.
                        If FnSamePoint(X1(1), Y1(1), X1(UboundDblX(X1)), Y1(UboundDblX(Y1))) = 1 Then
                            ReDim Preserve X1(UboundDblX(X1) - 1), Y1(UboundDblX(Y1) - 1), Z1(UboundDblX(Z1) - 1), VX01(UboundDblX(VX01) - 1), VY01(UboundDblX(VY01) - 1), VZ01(UboundDblX(VZ01) - 1)
                        End If
                    End If

                    If UboundDblX(X1) > 0 Then
                        ' A self-crossing outline is dropped. Nothing is written for it except the
                        ' debug message.
                        If oMath.CrossVertices(X1, Y1) Then
                            Debug.Print("cross vertices...")
                        Else
                            ' A chained outline passes through the same point test as a closed
                            ' entity before it is written.
                            If FindProfileType = 1 Then
                                InPolySpot = oMath.PointInPolygon(X, Y, X1, Y1)
                            Else
                                InPolySpot = True
                            End If
                            If InPolySpot = True Then
                                LDNewX = X1.Clone : LDNewY = Y1.Clone : LDNewZ = Z1.Clone

                                ' InArc is resized to the unfiltered length, so its indexes follow
                                ' the positions in rows 13 to 15.
                                ReDim InArc(UboundDblX(X1))
                                '4-3-19
                                FilterCount = 0 : ReDim LNewX(FilterCount), LNewY(FilterCount), LNewZ(FilterCount), VNewX(FilterCount), VNewY(FilterCount), VNewZ(FilterCount)

                                ' Points flagged in PointInArc are left out of rows 1-3 but remain
                                ' in rows 13-15. InArc marks them by their position in the
                                ' unfiltered list.
                                For p02 = 1 To UboundDblX(X1)
                                    If PointInArc(p02) = False Then
                                        FilterCount = FilterCount + 1 : ReDim Preserve LNewX(FilterCount), LNewY(FilterCount), LNewZ(FilterCount), VNewX(FilterCount), VNewY(FilterCount), VNewZ(FilterCount)
                                        LNewX(FilterCount) = X1(p02) : LNewY(FilterCount) = Y1(p02) : LNewZ(FilterCount) = Z1(p02)
                                    Else
                                        InArc(p02) = True
                                    End If
                                Next
                                ' Each edge runs from point p02 to point r, and the last edge
                                ' wraps back to point 1. For 4 points the edges are 1→2, 2→3, 3→4
                                ' and 4→1. A matching arc record is stored at the edge's end
                                ' vertex when it runs the same way, and at its start vertex when
                                ' it runs the other way.
                                For p02 = 1 To UboundDblX(LNewX)
                                    If p02 <> UboundDblX(LNewX) Then
                                        r = p02 + 1
                                    Else
                                        r = 1
                                    End If
                                    For p03 = 1 To UBound(SArc)
                                        If FnSamePoint(LNewX(p02), LNewY(p02), SArc(p03).P1.X, SArc(p03).P1.Y) = 1 And FnSamePoint(LNewX(r), LNewY(r), SArc(p03).P2.X, SArc(p03).P2.Y) = 1 Then
                                            ' The arc data goes on the edge's end vertex r. For
                                            ' the wrapping edge, r is 1.
                                            VNewX(r) = SArc(p03).ArcRadius
                                            VNewY(r) = SArc(p03).ArcCenter.X
                                            VNewZ(r) = SArc(p03).ArcCenter.Y
                                            Exit For
                                        End If
                                        If FnSamePoint(LNewX(r), LNewY(r), SArc(p03).P1.X, SArc(p03).P1.Y) = 1 And FnSamePoint(LNewX(p02), LNewY(p02), SArc(p03).P2.X, SArc(p03).P2.Y) = 1 Then
                                            VNewX(p02) = SArc(p03).ArcRadius
                                            VNewY(p02) = SArc(p03).ArcCenter.X
                                            VNewZ(p02) = SArc(p03).ArcCenter.Y
                                            Exit For
                                        End If
                                    Next
                                Next
                                ' This fallback runs only when at least one arc record exists. It
                                ' counts the vertices that received a non-zero radius.
                                If UBound(SArc) > 0 Then
                                    ArcCount = 0
                                    For p02 = 1 To UboundDblX(LNewX)
                                        If VNewX(p02) <> 0 Then ArcCount = ArcCount + 1
                                    Next
                                    ' If not every arc record was matched to an edge, the last
                                    ' record's data is put on vertex 1.
                                    If ArcCount <> UBound(SArc) Then
                                        VNewX(1) = SArc(UBound(SArc)).ArcRadius
                                        VNewY(1) = SArc(UBound(SArc)).ArcCenter.X
                                        VNewZ(1) = SArc(UBound(SArc)).ArcCenter.Y
                                    End If
                                End If

                                ' The filtered lists replace the working lists. From here on, rows
                                ' 1 to 6 describe the filtered outline.
                                X1 = LNewX.Clone : Y1 = LNewY.Clone : Z1 = LNewZ.Clone
                                VX01 = VNewX.Clone : VY01 = VNewY.Clone : VZ01 = VNewZ.Clone
                                ' An outline with one point or fewer is not written, and its
                                ' entities get no rows in hRes.
                                If UboundDblX(X1) > 1 Then
                                    ' Each accepted outline takes the next column, after any
                                    ' closed entities written in the first pass.
                                    G_V_Profile_i = G_V_Profile_i + 1 : ReDim Preserve ShapesArr(18, G_V_Profile_i)
                                    ShapesArr(1, G_V_Profile_i) = X1.Clone : ShapesArr(2, G_V_Profile_i) = Y1.Clone : ShapesArr(3, G_V_Profile_i) = Z1.Clone
                                    ShapesArr(4, G_V_Profile_i) = VX01.Clone : ShapesArr(5, G_V_Profile_i) = VY01.Clone : ShapesArr(6, G_V_Profile_i) = VZ01.Clone
                                    ShapesArr(13, G_V_Profile_i) = LDNewX.Clone : ShapesArr(14, G_V_Profile_i) = LDNewY.Clone : ShapesArr(15, G_V_Profile_i) = LDNewZ.Clone
                                    ' Row 16 is 0 when the chain's ends coincide and 1 otherwise,
                                    ' so open chains that do not cross themselves are emitted too.
                                    If oMath.FnSamePoint(dObj(Item_).P1.X, dObj(Item_).P1.Y, dObj(Item_).P2.X, dObj(Item_).P2.Y) = 1 Then
                                        ShapesArr(16, G_V_Profile_i) = 0
                                    Else
                                        ShapesArr(16, G_V_Profile_i) = 1
                                    End If
                                    ShapesArr(17, G_V_Profile_i) = 0
                                    ' One hRes row is added per entity in the chain, and every one
                                    ' of them gets the same profile number.
                                    r = VLine_i : VLine_i = VLine_i + UBound(dObj(Item_).entHandles)
                                    ReDim Preserve hRes(VLine_i), hProfileNo(VLine_i)
                                    For T1 = 1 To UBound(dObj(Item_).entHandles)
                                        hRes(r + T1) = dObj(Item_).entHandles(T1) : hProfileNo(r + T1) = G_V_Profile_i
                                    Next
                                End If
                                ' In point-test mode the walk stops after the first record that
                                ' passes the test. The current column count is returned even when
                                ' that outline had too few points to be written.
                                If FindProfileType = 1 Then
                                    FindShapes = G_V_Profile_i : Exit Function
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        End If

        ' The count equals the last column written in ShapesArr.
        FindShapes = G_V_Profile_i
        ' Exit Function keeps the normal path from running into the error handler below.
        Exit Function
Exception:
        ' Resume Next goes back to the statement after the one that failed, so work continues with
        ' whatever values were set before the error.
        Resume Next
    End Function
#End Region

End Class
End Namespace
