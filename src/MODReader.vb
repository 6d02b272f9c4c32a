Imports System.IO
Imports devDept.Eyeshot
Imports devDept.Eyeshot.Entities
Imports devDept.Geometry

''' <summary>
''' Reads the application's binary model file back, in the layout MODWriter writes: the text
''' "MOD", the Long version, the Long material count and the material records, the Long entity
''' count and one record per entity (a Long type id, that type's fields and the common data block).
''' A file from SaveViewport has a custom data string after every entity record and an extra data
''' segment at the end; a file from SaveEntity ends right after its one entity record.
''' </summary>
Public Class MODReader

    ''' <summary>
    ''' File number of the open file. The readers do nothing while it is 0.
    ''' </summary>
    Private iFr As Integer
    ''' <summary>
    ''' The version read from the header. It selects the layer field in ReadCommonData: version 1
    ''' holds an Integer, any other version the layer name as a string.
    ''' </summary>
    Private lVersion As Long
    Private fileName As String

    Public Sub New(ByVal fileName As String)
        Me.fileName = fileName
    End Sub

    ''' <summary>
    ''' Adds the file's materials and entities to v, after what v already holds; a material whose
    ''' name v already has is not added again. Every entity comes back with the colour, layer,
    ''' material, line weight, line type and custom data that were written. With bExtraData the
    ''' extra data segment (the drawing sheets' data) is loaded as well. Returns False when the
    ''' file is missing or is not a MOD file.
    ''' </summary>
    Public Function ReadMOD(ByVal v As ViewportLayout, ByVal bExtraData As Boolean) As Boolean

        ' Errors are shown and execution resumes at the next statement, as in MODWriter.
        On Error GoTo ErrorHandler

        Dim sID As String
        Dim lCount As Long
        Dim lIndex As Long
        Dim lId As Long
        Dim sCustom As String
        Dim oEnt As Entity

        If Me.fileName Is Nothing OrElse Not IsFile(Me.fileName) Then Exit Function

        iFr = FreeFile()
        FileOpen(iFr, Me.fileName, OpenMode.Binary, OpenAccess.Read)

        'File ID
        sID = GetFixedString(3)
        If sID <> "MOD" Then
            FileClose(iFr)
            iFr = 0
            Exit Function
        End If

        'Version
        FileGet(iFr, lVersion)

        'Materials
        FileGet(iFr, lCount)
        For lIndex = 1 To lCount
            ReadMaterial(v)
        Next

        'Entities
        FileGet(iFr, lCount)
        For lIndex = 1 To lCount

            If EOF(iFr) Then Exit For

            lId = 0
            FileGet(iFr, lId)
            oEnt = ReadEntity(lId)

            ' SaveViewport writes a custom data string after every record, SaveEntity none, so the
            ' string is read only when the file goes on.
            sCustom = ""
            If Not EOF(iFr) Then sCustom = GetString()

            If Not oEnt Is Nothing Then
                If sCustom <> "" Then oEnt.EntityData = New modFile.CustomData(sCustom)
                v.Entities.Add(oEnt)
            End If

        Next

        'Extra data segment
        If bExtraData Then LoadExtraData(iFr)

        'Close the file
        FileClose(iFr)
        iFr = 0

        ReadMOD = True

        Exit Function

ErrorHandler:
        ShowErrorMessage(Err.Description, "Function ReadMOD", "MODReader.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' Reads the record body for type id lId, common data included. Id 0 has no body and gives
    ''' Nothing, as does any id MODWriter does not write.
    ''' </summary>
    Private Function ReadEntity(ByVal lId As Long) As Entity

        On Error GoTo ErrorHandler

        If iFr = 0 Then Exit Function

        Select Case lId
            Case 1
                ReadEntity = ReadForPoint()
            Case 2
                ReadEntity = ReadForLine()
            Case 3
                ReadEntity = ReadForLinearPath()
            Case 4
                ReadEntity = ReadForCircle()
            Case 5
                ReadEntity = ReadForArc()
            Case 6
                ReadEntity = ReadForLinearDim()
            Case 7
                ReadEntity = ReadForRadialDim(False)
            Case 8
                ReadEntity = ReadForRadialDim(True)
            Case 9
                ReadEntity = ReadForEllipse()
            Case 10
                ReadEntity = ReadForEllipticalArc()
            Case 11
                ReadEntity = ReadForCurve()
            Case 12
                ReadEntity = ReadForAngularDim()
            ' Surfaces are stored with the Mesh layout and come back as meshes.
            Case 13, 14
                ReadEntity = ReadForMesh()
            Case 15
                ReadEntity = ReadForSolid()
            Case 16
                ReadEntity = ReadForText()
            Case Else
                ReadEntity = Nothing
        End Select

        Exit Function

ErrorHandler:
        ShowErrorMessage(Err.Description, "Function ReadEntity", "MODReader.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' Reads n characters written with no length in front of them.
    ''' </summary>
    Private Function GetFixedString(ByVal n As Long) As String

        Dim s As String = Space(CInt(n))

        If n > 0 Then FileGet(iFr, s)
        GetFixedString = s

    End Function

    ''' <summary>
    ''' Reads a string written by MODWriter.PutString: a Long length, then that many characters. A
    ''' length of 0 gives "".
    ''' </summary>
    Private Function GetString() As String

        On Error GoTo ErrorHandler

        Dim lLenString As Long

        GetString = ""
        If iFr = 0 Then Exit Function

        FileGet(iFr, lLenString)
        If lLenString > 0 Then GetString = GetFixedString(lLenString)

        Exit Function

ErrorHandler:
        ShowErrorMessage(Err.Description, "Function GetString", "MODReader.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' Reads a Long byte count and that many bytes of PNG; a count of 0 gives Nothing.
    ''' </summary>
    Private Function GetImage() As Bitmap

        On Error GoTo ErrorHandler

        Dim lLength As Long
        Dim bytes() As Byte

        FileGet(iFr, lLength)
        If lLength > 0 Then
            ReDim bytes(CInt(lLength) - 1)
            FileGet(iFr, bytes, , False)
            GetImage = New Bitmap(New MemoryStream(bytes))
        End If

        Exit Function

ErrorHandler:
        ShowErrorMessage(Err.Description, "Function GetImage", "MODReader.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' Layout as MODWriter.WriteMaterial: name; Ambient, Diffuse and Specular as R, G, B, A;
    ''' minifying function; description; shininess; environment; texture and environment map.
    ''' </summary>
    Private Sub ReadMaterial(ByVal v As ViewportLayout)

        On Error GoTo ErrorHandler

        Dim materialName As String
        Dim r As Byte, g As Byte, b As Byte, a As Byte
        Dim iMinify As Integer
        Dim oMat As New devDept.Graphics.Material(Color.White)

        If iFr = 0 Then Exit Sub

        materialName = GetString()

        FileGet(iFr, r) : FileGet(iFr, g) : FileGet(iFr, b) : FileGet(iFr, a)
        oMat.Ambient = Color.FromArgb(a, r, g, b)
        FileGet(iFr, r) : FileGet(iFr, g) : FileGet(iFr, b) : FileGet(iFr, a)
        oMat.Diffuse = Color.FromArgb(a, r, g, b)
        FileGet(iFr, r) : FileGet(iFr, g) : FileGet(iFr, b) : FileGet(iFr, a)
        oMat.Specular = Color.FromArgb(a, r, g, b)

        FileGet(iFr, iMinify)
        oMat.MinifyingFunction = iMinify
        oMat.Description = GetString()
        ' Read straight into the properties, so the width matches the one they were written with.
        FileGet(iFr, oMat.Shininess)
        FileGet(iFr, oMat.Environment)

        oMat.TextureImage = GetImage()
        oMat.EnvironmentMappingImage = GetImage()

        For Each oOld As devDept.Graphics.Material In v.Materials
            If oOld.GetKey() = materialName Then Exit Sub
        Next
        v.Materials.Add(materialName, oMat)

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub ReadMaterial", "MODReader.vb")
        Resume Next

    End Sub

    ''' <summary>
    ''' Reads the block MODWriter.AddCommonData writes at the end of every record and sets it on the
    ''' entity: colour method; R, G, B, A; layer; material name; line weight; visibility; line
    ''' type flag, with the line type name and scale when the flag is 1.
    ''' </summary>
    Private Sub ReadCommonData(ByVal entity As Entity)

        On Error GoTo ErrorHandler

        Dim b As Boolean
        Dim color As Byte
        Dim r As Byte, g As Byte, bl As Byte, a As Byte
        Dim lWeight As Single
        Dim intLayerIndex As Integer
        Dim iLineType As Integer
        Dim sLayerName As String = ""

        If iFr = 0 Then Exit Sub

        'Color
        FileGet(iFr, color)
        FileGet(iFr, r)
        FileGet(iFr, g)
        FileGet(iFr, bl)
        FileGet(iFr, a)
        entity.ColorMethod = CType(color, colorMethodType)
        entity.Color = System.Drawing.Color.FromArgb(a, r, g, bl)

        'Layer
        If lVersion = 1 Then
            FileGet(iFr, intLayerIndex)
        Else
            sLayerName = GetString()
            If sLayerName <> "" Then entity.LayerName = sLayerName
        End If

        'Material
        entity.MaterialName = GetString()

        'LineWeight
        FileGet(iFr, lWeight)
        entity.LineWeight = lWeight

        'Visibility
        FileGet(iFr, b)
        entity.Visible = b

        'LineType
        FileGet(iFr, iLineType)
        If iLineType = 1 Then
            entity.LineTypeName = GetString()
            FileGet(iFr, entity.LineTypeScale)
        End If

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub ReadCommonData", "MODReader.vb")
        Resume Next

    End Sub

    Private Function ReadForPoint3D() As Point3D

        On Error GoTo ErrorHandler

        Dim x As Double, y As Double, z As Double

        FileGet(iFr, x)
        FileGet(iFr, y)
        FileGet(iFr, z)
        ReadForPoint3D = New Point3D(x, y, z)

        Exit Function

ErrorHandler:
        ShowErrorMessage(Err.Description, "Function ReadForPoint3D", "MODReader.vb")
        Resume Next

    End Function

    Private Function ReadForPoint4D() As Point4D

        On Error GoTo ErrorHandler

        Dim x As Double, y As Double, z As Double, w As Double

        FileGet(iFr, x)
        FileGet(iFr, y)
        FileGet(iFr, z)
        FileGet(iFr, w)
        ReadForPoint4D = New Point4D(x, y, z, w)

        Exit Function

ErrorHandler:
        ShowErrorMessage(Err.Description, "Function ReadForPoint4D", "MODReader.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' Origin, AxisX and AxisY, as MODWriter.WriteForPlane writes them.
    ''' </summary>
    Private Function ReadForPlane() As Plane

        On Error GoTo ErrorHandler

        Dim origin As Point3D = ReadForPoint3D()
        Dim axisX As Point3D = ReadForPoint3D()
        Dim axisY As Point3D = ReadForPoint3D()

        ReadForPlane = New Plane(origin, New Vector3D(axisX.X, axisX.Y, axisX.Z), New Vector3D(axisY.X, axisY.Y, axisY.Z))

        Exit Function

ErrorHandler:
        ShowErrorMessage(Err.Description, "Function ReadForPlane", "MODReader.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' The domain's t0 and t1.
    ''' </summary>
    Private Sub ReadForInterval(ByRef t0 As Double, ByRef t1 As Double)

        On Error GoTo ErrorHandler

        FileGet(iFr, t0)
        FileGet(iFr, t1)

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub ReadForInterval", "MODReader.vb")
        Resume Next

    End Sub

    ''' <summary>
    ''' An Integer count, then X, Y, Z for each point.
    ''' </summary>
    Private Function ReadForVertices() As Point3D()

        On Error GoTo ErrorHandler

        Dim n As Integer
        Dim i As Integer
        Dim vertices() As Point3D

        FileGet(iFr, n)
        ReDim vertices(n - 1)
        For i = 0 To n - 1
            vertices(i) = ReadForPoint3D()
        Next
        ReadForVertices = vertices

        Exit Function

ErrorHandler:
        ShowErrorMessage(Err.Description, "Function ReadForVertices", "MODReader.vb")
        Resume Next

    End Function

    Private Function ReadForDoubles() As Double()

        On Error GoTo ErrorHandler

        Dim n As Integer
        Dim i As Integer
        Dim values() As Double

        FileGet(iFr, n)
        ReDim values(n - 1)
        For i = 0 To n - 1
            FileGet(iFr, values(i))
        Next
        ReadForDoubles = values

        Exit Function

ErrorHandler:
        ShowErrorMessage(Err.Description, "Function ReadForDoubles", "MODReader.vb")
        Resume Next

    End Function

    Private Function ReadForPoint() As Entity

        On Error GoTo ErrorHandler

        Dim entityPoint As New Point(ReadForPoint3D())

        ReadCommonData(entityPoint)
        ReadForPoint = entityPoint

        Exit Function

ErrorHandler:
        ShowErrorMessage(Err.Description, "Function ReadForPoint", "MODReader.vb")
        Resume Next

    End Function

    Private Function ReadForLine() As Entity

        On Error GoTo ErrorHandler

        Dim startPoint As Point3D = ReadForPoint3D()
        Dim endPoint As Point3D = ReadForPoint3D()
        Dim entityLine As New Line(startPoint, endPoint)

        ReadCommonData(entityLine)
        ReadForLine = entityLine

        Exit Function

ErrorHandler:
        ShowErrorMessage(Err.Description, "Function ReadForLine", "MODReader.vb")
        Resume Next

    End Function

    Private Function ReadForLinearPath() As Entity

        On Error GoTo ErrorHandler

        Dim entityLinearPath As New LinearPath(ReadForVertices())

        ReadCommonData(entityLinearPath)
        ReadForLinearPath = entityLinearPath

        Exit Function

ErrorHandler:
        ShowErrorMessage(Err.Description, "Function ReadForLinearPath", "MODReader.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' Layout: domain, center, plane, radius.
    ''' </summary>
    Private Function ReadForCircle() As Entity

        On Error GoTo ErrorHandler

        Dim t0 As Double, t1 As Double

        ReadForInterval(t0, t1)

        Dim center As Point3D = ReadForPoint3D()
        Dim plane As Plane = ReadForPlane()
        Dim radius As Double

        FileGet(iFr, radius)

        Dim entityCircle As New Circle(plane, center, radius)

        ReadCommonData(entityCircle)
        ReadForCircle = entityCircle

        Exit Function

ErrorHandler:
        ShowErrorMessage(Err.Description, "Function ReadForCircle", "MODReader.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' Layout: domain, center, plane, radius, start point, end point. The domain holds the start
    ''' and end angles in radians.
    ''' </summary>
    Private Function ReadForArc() As Entity

        On Error GoTo ErrorHandler

        Dim t0 As Double, t1 As Double

        ReadForInterval(t0, t1)

        Dim center As Point3D = ReadForPoint3D()
        Dim plane As Plane = ReadForPlane()
        Dim radius As Double

        FileGet(iFr, radius)

        ' The end points are implied by the domain, which keeps the arc exactly as it was.
        Dim startPoint As Point3D = ReadForPoint3D()
        Dim endPoint As Point3D = ReadForPoint3D()
        Dim entityArc As New Arc(plane, center, radius, t0, t1)

        ReadCommonData(entityArc)
        ReadForArc = entityArc

        Exit Function

ErrorHandler:
        ShowErrorMessage(Err.Description, "Function ReadForArc", "MODReader.vb")
        Resume Next

    End Function

    Private Function ReadForEllipse() As Entity

        On Error GoTo ErrorHandler

        Dim t0 As Double, t1 As Double

        ReadForInterval(t0, t1)

        Dim center As Point3D = ReadForPoint3D()
        Dim plane As Plane = ReadForPlane()
        Dim radiusX As Double, radiusY As Double

        FileGet(iFr, radiusX)
        FileGet(iFr, radiusY)

        Dim entityEllipse As New Ellipse(plane, center, radiusX, radiusY)

        ReadCommonData(entityEllipse)
        ReadForEllipse = entityEllipse

        Exit Function

ErrorHandler:
        ShowErrorMessage(Err.Description, "Function ReadForEllipse", "MODReader.vb")
        Resume Next

    End Function

    Private Function ReadForEllipticalArc() As Entity

        On Error GoTo ErrorHandler

        Dim t0 As Double, t1 As Double

        ReadForInterval(t0, t1)

        Dim center As Point3D = ReadForPoint3D()
        Dim plane As Plane = ReadForPlane()
        Dim radiusX As Double, radiusY As Double

        FileGet(iFr, radiusX)
        FileGet(iFr, radiusY)

        ' The end points are implied by the domain, which keeps the arc exactly as it was.
        Dim startPoint As Point3D = ReadForPoint3D()
        Dim endPoint As Point3D = ReadForPoint3D()
        Dim entityEllipticalArc As New EllipticalArc(plane, center, radiusX, radiusY, t0, t1, True)

        ReadCommonData(entityEllipticalArc)
        ReadForEllipticalArc = entityEllipticalArc

        Exit Function

ErrorHandler:
        ShowErrorMessage(Err.Description, "Function ReadForEllipticalArc", "MODReader.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' Layout: control points (Integer count, then X, Y, Z, W each), knot vector, degree.
    ''' </summary>
    Private Function ReadForCurve() As Entity

        On Error GoTo ErrorHandler

        Dim n As Integer
        Dim i As Integer
        Dim ctrlPoints() As Point4D
        Dim knotVector() As Double
        Dim degree As Integer

        FileGet(iFr, n)
        ReDim ctrlPoints(n - 1)
        For i = 0 To n - 1
            ctrlPoints(i) = ReadForPoint4D()
        Next
        knotVector = ReadForDoubles()
        FileGet(iFr, degree)

        Dim entityCurve As New Curve(degree, knotVector, ctrlPoints)

        ReadCommonData(entityCurve)
        ReadForCurve = entityCurve

        Exit Function

ErrorHandler:
        ShowErrorMessage(Err.Description, "Function ReadForCurve", "MODReader.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' Layout: plane, ExtLine1, ExtLine2, dimension line position, text height, suffix, prefix,
    ''' precision, linear scale.
    ''' </summary>
    Private Function ReadForLinearDim() As Entity

        On Error GoTo ErrorHandler

        Dim plane As Plane = ReadForPlane()
        Dim extLine1 As Point3D = ReadForPoint3D()
        Dim extLine2 As Point3D = ReadForPoint3D()
        Dim dimLinePosition As Point3D = ReadForPoint3D()
        Dim height As Double

        FileGet(iFr, height)

        Dim entityDim As New LinearDim(plane, extLine1, extLine2, dimLinePosition, height)

        entityDim.TextSuffix = GetString()
        entityDim.TextPrefix = GetString()
        FileGet(iFr, entityDim.Precision)
        FileGet(iFr, entityDim.LinearScale)

        ReadCommonData(entityDim)
        ReadForLinearDim = entityDim

        Exit Function

ErrorHandler:
        ShowErrorMessage(Err.Description, "Function ReadForLinearDim", "MODReader.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' RadialDim and DiametricDim share one layout: plane, center, radius, dimension line position,
    ''' text height.
    ''' </summary>
    Private Function ReadForRadialDim(ByVal bDiametric As Boolean) As Entity

        On Error GoTo ErrorHandler

        Dim plane As Plane = ReadForPlane()
        Dim center As Point3D = ReadForPoint3D()
        Dim radius As Double

        FileGet(iFr, radius)

        Dim dimLinePosition As Point3D = ReadForPoint3D()
        Dim height As Double

        FileGet(iFr, height)

        Dim circ As New Circle(plane, center, radius)
        Dim entityDim As Entity

        If bDiametric Then
            entityDim = New DiametricDim(circ, dimLinePosition, height)
        Else
            entityDim = New RadialDim(circ, dimLinePosition, height)
        End If

        ReadCommonData(entityDim)
        ReadForRadialDim = entityDim

        Exit Function

ErrorHandler:
        ShowErrorMessage(Err.Description, "Function ReadForRadialDim", "MODReader.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' Layout: center (the insertion point), plane, ExtLine1, ExtLine2, dimension line position,
    ''' text height.
    ''' </summary>
    Private Function ReadForAngularDim() As Entity

        On Error GoTo ErrorHandler

        Dim center As Point3D = ReadForPoint3D()
        Dim plane As Plane = ReadForPlane()
        Dim extLine1 As Point3D = ReadForPoint3D()
        Dim extLine2 As Point3D = ReadForPoint3D()
        Dim dimLinePosition As Point3D = ReadForPoint3D()
        Dim height As Double

        FileGet(iFr, height)

        ' The angle is measured about the center, so the plane is put there.
        Dim entityDim As New AngularDim(New Plane(center, plane.AxisX, plane.AxisY), extLine1, extLine2, dimLinePosition, height)

        ReadCommonData(entityDim)
        ReadForAngularDim = entityDim

        Exit Function

ErrorHandler:
        ShowErrorMessage(Err.Description, "Function ReadForAngularDim", "MODReader.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' Layout: plane, text, insertion point, height, alignment byte, backward flag, vertices.
    ''' </summary>
    Private Function ReadForText() As Entity

        On Error GoTo ErrorHandler

        Dim plane As Plane = ReadForPlane()
        Dim textString As String = GetString()
        Dim insertPoint As Point3D = ReadForPoint3D()
        Dim height As Double
        Dim alignment As Byte
        Dim backward As Boolean

        FileGet(iFr, height)
        FileGet(iFr, alignment)
        FileGet(iFr, backward)
        ' The vertices are rebuilt from the text, so the stored ones are only skipped.
        ReadForVertices()

        Dim entityText As New Text(plane, insertPoint, textString, height)

        entityText.Alignment = alignment
        entityText.Backward = backward

        ReadCommonData(entityText)
        ReadForText = entityText

        Exit Function

ErrorHandler:
        ShowErrorMessage(Err.Description, "Function ReadForText", "MODReader.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' Layout: mesh nature, edge style, vertices, triangles (Integer count, then V1, V2, V3 each),
    ''' texture coordinates (Integer count, then Single X and Y each).
    ''' </summary>
    Private Function ReadForMesh() As Entity

        On Error GoTo ErrorHandler

        Dim nature As Integer
        Dim edgeStyle As Integer
        Dim vertices() As Point3D
        Dim triangles() As IndexTriangle
        Dim textureCoords() As PointF
        Dim n As Integer
        Dim i As Integer
        Dim v1 As Integer, v2 As Integer, v3 As Integer
        Dim x As Single, y As Single

        FileGet(iFr, nature)
        FileGet(iFr, edgeStyle)
        vertices = ReadForVertices()

        FileGet(iFr, n)
        ReDim triangles(n - 1)
        For i = 0 To n - 1
            FileGet(iFr, v1)
            FileGet(iFr, v2)
            FileGet(iFr, v3)
            triangles(i) = New IndexTriangle(v1, v2, v3)
        Next

        FileGet(iFr, n)
        If n > 0 Then
            ReDim textureCoords(n - 1)
            For i = 0 To n - 1
                FileGet(iFr, x)
                FileGet(iFr, y)
                textureCoords(i) = New PointF(x, y)
            Next
        End If

        Dim entityMesh As New Mesh(vertices, triangles, CType(nature, Mesh.natureType))

        entityMesh.EdgeStyle = edgeStyle
        If Not textureCoords Is Nothing Then entityMesh.TextureCoords = textureCoords

        ReadCommonData(entityMesh)
        ReadForMesh = entityMesh

        Exit Function

ErrorHandler:
        ShowErrorMessage(Err.Description, "Function ReadForMesh", "MODReader.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' Layout: an Integer surface flag, the texture mapping block (a flag, then mapping mode, ScaleX,
    ''' ScaleY, Max and Min when it is 1), the portion count and the portions (edge data, faces,
    ''' cycles, vertices each).
    ''' </summary>
    Private Function ReadForSolid() As Entity

        On Error GoTo ErrorHandler

        Dim iFlag As Integer
        Dim iMode As Integer
        Dim n As Integer
        Dim i As Integer
        Dim j As Integer
        Dim oMapping As devDept.Graphics.TextureMapping = Nothing
        Dim portions() As Solid.Portion

        'Nurbs surface flag
        FileGet(iFr, iFlag)

        'Texture mapping
        FileGet(iFr, iFlag)
        If iFlag = 1 Then
            oMapping = New devDept.Graphics.TextureMapping
            FileGet(iFr, iMode)
            oMapping.MappingMode = iMode
            FileGet(iFr, oMapping.ScaleX)
            FileGet(iFr, oMapping.ScaleY)
            oMapping.Max = ReadForPoint3D()
            oMapping.Min = ReadForPoint3D()
        End If

        'Portions
        FileGet(iFr, n)
        ReDim portions(n - 1)
        For i = 0 To n - 1

            Dim oPortion As New Solid.Portion
            Dim edgeDatas() As Solid.EdgeData
            Dim faces() As Solid.Face
            Dim cycles() As Solid.Cycle
            Dim count As Integer

            'Edge data
            FileGet(iFr, count)
            ReDim edgeDatas(count - 1)
            For j = 0 To count - 1
                edgeDatas(j) = New Solid.EdgeData
                FileGet(iFr, edgeDatas(j).Type)
                FileGet(iFr, edgeDatas(j).BeginVertex)
                FileGet(iFr, edgeDatas(j).EndVertex)
                FileGet(iFr, edgeDatas(j).PreviousEdge)
                FileGet(iFr, edgeDatas(j).NextEdge)
                FileGet(iFr, edgeDatas(j).PreviousFace)
                FileGet(iFr, edgeDatas(j).NextFace)
                FileGet(iFr, edgeDatas(j).Angle)
            Next

            'Faces
            FileGet(iFr, count)
            ReDim faces(count - 1)
            For j = 0 To count - 1
                faces(j) = New Solid.Face
                FileGet(iFr, faces(j).FaceLabel)
                FileGet(iFr, faces(j).FirstContour)
            Next

            'Cycles
            FileGet(iFr, count)
            ReDim cycles(count - 1)
            For j = 0 To count - 1
                cycles(j) = New Solid.Cycle
                FileGet(iFr, cycles(j).FirstEdge)
                FileGet(iFr, cycles(j).NextContour)
            Next

            oPortion.EdgeDatas = edgeDatas
            oPortion.Faces = faces
            oPortion.Cycles = cycles
            oPortion.Vertices = ReadForVertices()
            portions(i) = oPortion

        Next

        Dim entitySolid As New Solid(Solid.brepType.closed, oMapping, portions)

        ReadCommonData(entitySolid)
        ReadForSolid = entitySolid

        Exit Function

ErrorHandler:
        ShowErrorMessage(Err.Description, "Function ReadForSolid", "MODReader.vb")
        Resume Next

    End Function

End Class
