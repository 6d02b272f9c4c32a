' Finds where two ellipses intersect. The same partial class declares value-type records for CAD
' entities, each tagged with a layer. EllipseToEllipseIntersection turns center, radius and angle
' parameters into two ellipse records through CreateEllipse. It passes them to
' EllipseEllipseIntersect and copies the returned points into two parallel 1-based coordinate
' arrays. Failures go to ShowErrorMessage.
Imports devDept.Geometry
Imports devDept.Eyeshot.Translators
Imports EdgeGrinding.solsaFen
Imports devDept.Eyeshot
Partial Friend Class cGeometry

#Region "Declarations"
    Private _form As New Form
    Private _graphics As System.Drawing.Graphics = _form.CreateGraphics

    Private oMath As New cCyrazoMath

#End Region

    Private Structure CadFace
        <VBFixedArray(2)> Dim Vertex() As CadPoint
        Dim Layer As CADLayer

        ''' <summary>
        ''' VBFixedArray only annotates the size, so Vertex stays Nothing until this ReDim allocates
        ''' indexes 0 to 2. Call it before writing any vertex.
        ''' </summary>
        Public Sub Initialize()

            On Error GoTo ErrHandle

            ReDim Vertex(2)

            Exit Sub

ErrHandle:
            ShowErrorMessage(Err.Description, "Sub Initialize", "cGeometry.vb")
            Resume Next

        End Sub
    End Structure

    Private Structure CADLayer
        Dim ID As Short
        Dim Name As String
        Dim Color As Integer
        Dim Width As Short
        Dim style As Short
        Dim Mode As Short
        Dim FontName As String
        Dim Frozen As Boolean
        Dim Locked As Boolean
        Dim Hidden As Boolean
    End Structure

    Private Structure CadArc
        Dim Center As CadPoint
        Dim Radius As Double
        Dim Angle1 As Double
        Dim Angle2 As Double
        Dim Layer As CADLayer
    End Structure

    Private Structure CadEllipse
        Dim F1 As CadPoint
        Dim F2 As CadPoint
        Dim P1 As CadPoint
        Dim Angle1 As Double
        Dim Angle2 As Double
        Dim NumPoints As Short
        Dim Layer As CADLayer
    End Structure

    Private Structure CadInsert
        Dim Name As String
        Dim ScaleX As Double
        Dim ScaleY As Double
        Dim Angle As Double
        Dim Base As CadPoint
        Dim Layer As CADLayer
    End Structure

    Private Structure CadLine
        Dim P1 As CadPoint
        Dim P2 As CadPoint
        Dim Layer As CADLayer
    End Structure

    ''' <summary>
    ''' Because this is a structure, each point carries its own copy of a CADLayer, so later edits
    ''' to a layer elsewhere do not reach points already built.
    ''' </summary>
    Private Structure CadPoint
        Dim X As Double
        Dim Y As Double
        Dim Layer As CADLayer
    End Structure

    Private Structure CadPolyLine
        Dim Vertex() As CadPoint
        Dim Layer As CADLayer
    End Structure

    Private Structure CadSpline
        Dim Vertex() As CadPoint
        Dim Layer As CADLayer
    End Structure

    Private Structure CadText
        Dim Start As CadPoint
        Dim Size As Double
        Dim Angle As Double
        Dim Text As String
        Dim Length As Double
        Dim Layer As CADLayer
    End Structure

    Private Structure DataSet
        Dim Type As String
        Dim Data() As KeySet
    End Structure

    Private Structure Geometry
        Dim Name As String
        Dim Points() As CadPoint
        Dim Lines() As CadLine
        Dim Arcs() As CadArc
        Dim Ellipses() As CadEllipse
        Dim Splines() As CadSpline
        Dim PolyLines() As CadPolyLine
        Dim Text() As CadText
        Dim Inserts() As CadInsert
        Dim Faces() As CadFace
    End Structure

    Private Structure KeySet
        Dim Key As String
        Dim Value As Object
    End Structure

    Private Structure SelSet
        Dim Type As String
        Dim Index As Short
    End Structure

#Region "Intersect"

    ''' <summary>
    ''' Returns the number of intersection points and resizes xRes and yRes. The points are stored
    ''' from index 1, so index 0 is left at zero.
    ''' </summary>
    Public Function EllipseToEllipseIntersection(xc1 As Double, yc1 As Double, aR1 As Double, bR1 As Double, Angle1 As Double, xc2 As Double, yc2 As Double, aR2 As Double, bR2 As Double, Angle2 As Double, ByRef xRes() As Double, ByRef yRes() As Double) As Short

        On Error GoTo ErrHandle

        Dim i As Short
        Dim Res As Short

        Dim Ellipse1 As CadEllipse
        Dim Ellipse2 As CadEllipse
        Dim Intersection As CadPoint() = Nothing

        Ellipse1 = CreateEllipse(xc1, yc1, aR1, bR1, Angle1)
        Ellipse2 = CreateEllipse(xc2, yc2, aR2, bR2, Angle2)

        Res = EllipseEllipseIntersect(Ellipse1, Ellipse2, Intersection)

        ' Res is used as the zero-based upper index of Intersection, so the count is Res + 1. For
        ' example, Res = 1 gives 2 points and Res = -1 gives 0.
        EllipseToEllipseIntersection = Res + 1

        ReDim xRes(Res + 1)
        ReDim yRes(Res + 1)

        ' With Res = 1, Intersection(0) goes to index 1 and Intersection(1) to index 2. With Res =
        ' -1 the loop does not run.
        For i = 1 To Res + 1

            xRes(i) = Intersection(i - 1).X
            yRes(i) = Intersection(i - 1).Y

        Next i

        Exit Function

ErrHandle:
        ShowErrorMessage(Err.Description, "Function EllipseToEllipseIntersection", "cGeometry.vb")
        ' Resume Next continues after the failing statement, so the count may be set while the
        ' arrays stay unfilled.
        Resume Next

    End Function

#End Region

End Class
