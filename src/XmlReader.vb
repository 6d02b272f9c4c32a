Imports System.IO
Imports devDept.Eyeshot
Imports devDept.Eyeshot.Entities
Imports devDept.Geometry

''' <summary>
''' Reads the XML document XmlWriter writes (a ViewportLayout root holding Materials and Entities)
''' and adds its materials and entities to a viewport. Numbers are read with XmlConvert, the way
''' XmlWriter wrote them, so the current culture does not matter. Every routine reports its own
''' errors with ShowErrorMessage and carries on, as in XmlWriter.
''' </summary>
Public Class XmlReader

    ''' <summary>
    ''' Set once by the constructor and read only by ReadXML; when it is Nothing, ReadXML returns
    ''' without touching the viewport.
    ''' </summary>
    Dim fileName As String

    Public Sub New(ByVal fileName As String)
        ' MyClass picks out the field, because the parameter has the same name and would otherwise
        ' hide it.
        MyClass.fileName = fileName
    End Sub

    ''' <summary>
    ''' Adds the file's materials and entities to v, after what v already holds; a material whose
    ''' name v already has is not added again. XmlWriter stores no layer, so the entities keep the
    ''' default layer until the caller sets one.
    ''' </summary>
    Public Sub ReadXML(ByVal v As devDept.Eyeshot.ViewportLayout)

        ' Any error from here on is reported by the handler, and Resume Next then carries on with
        ' the statement after the one that failed, so one bad element does not stop the rest of
        ' the load.
        On Error GoTo err_

        Dim xDoc As XDocument
        Dim xViewport As XElement
        Dim oEnt As Entity

        ' When there is no file name, or IsFile rejects it, the sub returns without reporting
        ' anything.
        If fileName Is Nothing OrElse Not IsFile(fileName) Then Exit Sub

        xDoc = XDocument.Load(fileName)
        xViewport = xDoc.Root

        ' Materials are added before any entity. So when an entity that names one through
        ' MaterialName reaches v, that material is already in v.Materials.
        If Not xViewport.Element("Materials") Is Nothing Then
            For Each xMaterial As XElement In xViewport.Element("Materials").Elements("Material")
                ReadMaterial(v, xMaterial)
            Next
        End If

        If Not xViewport.Element("Entities") Is Nothing Then
            ' Elements() takes every child, whatever its name. ReadElement dispatches on the name
            ' and returns Nothing for one it does not know.
            For Each xEntity As XElement In xViewport.Element("Entities").Elements()
                oEnt = ReadElement(xEntity)
                ' Only entities that were actually built are added, in document order, after
                ' whatever v.Entities already held.
                If Not oEnt Is Nothing Then v.Entities.Add(oEnt)
            Next
        End If

        ' Keeps normal flow out of the handler below.
        Exit Sub

err_:
        ShowErrorMessage(Err.Description, "Sub ReadXML", "XmlReader.vb")
        Resume Next

    End Sub

    ''' <summary>
    ''' Builds the entity an element describes, by its element name, with its common data set. An
    ''' unknown name gives Nothing.
    ''' </summary>
    Private Function ReadElement(ByVal e As XElement) As Entity

        ' If a constructor call in a Case fails, Resume Next moves past End Select with ent still
        ' Nothing. That entity is then skipped and gets no common data.
        On Error GoTo err_

        Dim ent As Entity = Nothing

        Select Case e.Name.LocalName
            Case "Point"
                ' XElement converts to Double through XmlConvert, so a decimal point reads the
                ' same under any culture; an absent child makes that conversion throw.
                ent = New devDept.Eyeshot.Entities.Point(ReadPoint3D(e.Element("Point")))
            Case "Line"
                ent = New devDept.Eyeshot.Entities.Line(ReadPoint3D(e.Element("StartPoint")), ReadPoint3D(e.Element("EndPoint")))
            Case "LinearPath"
                ent = New devDept.Eyeshot.Entities.LinearPath(ReadVertices(e.Element("Vertices")))
            Case "Circle"
                ' The circle is rebuilt from its stored plane, centre and radius; the plane's own
                ' origin is passed unchanged.
                ent = New devDept.Eyeshot.Entities.Circle(ReadPlane(e.Element("Plane")), ReadPoint3D(e.Element("Center")), CDbl(e.Element("Radius")))
            ' The domain holds the start and end angles in radians.
            Case "Arc"
                ent = New devDept.Eyeshot.Entities.Arc(ReadPlane(e.Element("Plane")), ReadPoint3D(e.Element("Center")), CDbl(e.Element("Radius")),
                                                       CDbl(e.Element("Domain").Element("t0")), CDbl(e.Element("Domain").Element("t1")))
            Case "Ellipse"
                ent = New devDept.Eyeshot.Entities.Ellipse(ReadPlane(e.Element("Plane")), ReadPoint3D(e.Element("Center")),
                                                           CDbl(e.Element("RadiusX")), CDbl(e.Element("RadiusY")))
            ' The domain holds the start and end parameters in radians, t0 below t1.
            Case "EllipticalArc"
                ent = New devDept.Eyeshot.Entities.EllipticalArc(ReadPlane(e.Element("Plane")), ReadPoint3D(e.Element("Center")),
                                                                 CDbl(e.Element("RadiusX")), CDbl(e.Element("RadiusY")),
                                                                 CDbl(e.Element("Domain").Element("t0")), CDbl(e.Element("Domain").Element("t1")), True)
            Case "Curve"
                ent = New devDept.Eyeshot.Entities.Curve(CInt(e.Element("Degree")), ReadKnotVector(e.Element("KnotVectors")), ReadCtrlPoints(e.Element("CtrlPoints")))
            ' The angle is measured about Center, so the plane is put there.
            Case "AngularDim"
                ' The stored plane supplies only its axes; the origin is replaced by Center. For
                ' example, with Center (5,0,0) and plane axes X and Y, the dimension plane is the
                ' XY plane moved to (5,0,0).
                Dim anglePlane As Plane = ReadPlane(e.Element("Plane"))
                ent = New devDept.Eyeshot.Entities.AngularDim(New Plane(ReadPoint3D(e.Element("Center")), anglePlane.AxisX, anglePlane.AxisY),
                                                              ReadPoint3D(e.Element("ExtLine1")), ReadPoint3D(e.Element("ExtLine2")),
                                                              ReadPoint3D(e.Element("DimLinePosition")), CDbl(e.Element("Height")))
            Case "LinearDim"
                ent = New devDept.Eyeshot.Entities.LinearDim(ReadPlane(e.Element("Plane")), ReadPoint3D(e.Element("ExtLine1")), ReadPoint3D(e.Element("ExtLine2")),
                                                             ReadPoint3D(e.Element("DimLinePosition")), CDbl(e.Element("Height")))
            Case "RadialDim"
                ' A radial dimension needs a circle, so a temporary Circle is built from the same
                ' Plane, Center and Radius children a Circle element uses.
                ent = New devDept.Eyeshot.Entities.RadialDim(New devDept.Eyeshot.Entities.Circle(ReadPlane(e.Element("Plane")), ReadPoint3D(e.Element("Center")), CDbl(e.Element("Radius"))),
                                                             ReadPoint3D(e.Element("DimLinePosition")), CDbl(e.Element("Height")))
            Case "DiametricDim"
                ent = New devDept.Eyeshot.Entities.DiametricDim(New devDept.Eyeshot.Entities.Circle(ReadPlane(e.Element("Plane")), ReadPoint3D(e.Element("Center")), CDbl(e.Element("Radius"))),
                                                                ReadPoint3D(e.Element("DimLinePosition")), CDbl(e.Element("Height")))
            Case "Surface"
                ent = ReadSurface(e)
            Case "Mesh"
                ent = ReadMesh(e)
            Case "Solid"
                ent = ReadSolid(e)
        End Select

        ' Common data is applied after construction, so it overrides whatever defaults the
        ' constructor set.
        If Not ent Is Nothing Then AddCommonData(ent, e)

        Return ent
        ' Not reached normally; it is where Resume Next lands if the Return line itself fails, and
        ' the function then returns its default, Nothing.
        Exit Function

err_:
        ShowErrorMessage(Err.Description, "Function ReadElement", "XmlReader.vb")
        Resume Next

    End Function

    Private Sub ReadMaterial(ByVal v As devDept.Eyeshot.ViewportLayout, ByVal xMaterial As XElement)

        On Error GoTo err_

        ' CStr on an absent element gives Nothing rather than an error.
        Dim materialName As String = CStr(xMaterial.Element("Name"))
        ' The white colour is only a starting value; each property below overwrites it. When one
        ' child is missing or malformed, its line fails, the handler reports it, and that property
        ' keeps its earlier value.
        Dim material As New devDept.Graphics.Material(Color.White)

        material.Ambient = ReadColor(xMaterial.Element("Ambient"))
        material.Diffuse = ReadColor(xMaterial.Element("Diffuse"))
        material.Specular = ReadColor(xMaterial.Element("Specular"))
        material.MinifyingFunction = CInt(xMaterial.Element("Minify"))
        material.Description = CStr(xMaterial.Element("Description"))
        material.Shininess = CSng(xMaterial.Element("Shininess"))
        material.Environment = CSng(xMaterial.Element("Environment"))
        material.TextureImage = ReadImage(xMaterial.Element("Texture"))
        material.EnvironmentMappingImage = ReadImage(xMaterial.Element("EnvironmentMappingImage"))

        ' The material is fully read before this check, so for a duplicate name the copy already
        ' in v wins and the new one is discarded.
        For Each oOld As devDept.Graphics.Material In v.Materials
            If oOld.GetKey() = materialName Then Exit Sub
        Next
        v.Materials.Add(materialName, material)

        Exit Sub

err_:
        ShowErrorMessage(Err.Description, "Sub ReadMaterial", "XmlReader.vb")
        Resume Next

    End Sub

    ''' <summary>
    ''' An image block is a Length and the Base64 PNG Bytes; the buffer written may be longer than
    ''' Length, so only Length bytes are used. A missing block or a Length of 0 gives Nothing.
    ''' </summary>
    Private Function ReadImage(ByVal e As XElement) As Bitmap

        On Error GoTo err_

        Dim lLength As Long
        Dim bytes() As Byte

        If e Is Nothing Then Return Nothing
        ' A missing Length makes CLng throw. The handler reports it, and lLength stays 0, so the
        ' next line returns Nothing.
        lLength = CLng(e.Element("Length"))
        If lLength <= 0 Then Return Nothing

        bytes = Convert.FromBase64String(CStr(e.Element("Bytes")))
        ' The stream covers only the first lLength bytes of the decoded buffer. For example, with
        ' Length 5000 and an 8192-byte buffer, the Bitmap is read from bytes 0 to 4999.
        Return New Bitmap(New MemoryStream(bytes, 0, CInt(lLength)))
        Exit Function

err_:
        ShowErrorMessage(Err.Description, "Function ReadImage", "XmlReader.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' Sets the fields XmlWriter.AddCommonData writes after the type-specific children.
    ''' </summary>
    Private Sub AddCommonData(ByVal entity As Entity, ByVal e As XElement)

        On Error GoTo err_

        ' Each property is set on its own line. A missing child fails only that line, and the
        ' handler moves on to the next property.
        entity.ColorMethod = CInt(e.Element("ColorMethod"))
        entity.Color = ReadColor(e.Element("Color"))
        entity.MaterialName = CStr(e.Element("MaterialName"))
        entity.LineWeight = CSng(e.Element("LineWeight"))
        entity.Visible = CBool(e.Element("Visible"))
        entity.LineTypeMethod = CInt(e.Element("LineTypeMethod"))
        ' An absent LineTypeName means there was none.
        If e.Element("LineTypeName") Is Nothing Then
            ' Without this test, CStr of the absent element would set the name to Nothing rather
            ' than an empty string.
            entity.LineTypeName = ""
        Else
            entity.LineTypeName = CStr(e.Element("LineTypeName"))
        End If
        entity.LineTypeScale = CSng(e.Element("LineTypeScale"))

        Exit Sub

err_:
        ShowErrorMessage(Err.Description, "Sub AddCommonData", "XmlReader.vb")
        Resume Next

    End Sub

    Private Function ReadColor(ByVal e As XElement) As Color

        On Error GoTo err_

        ' Children are read in FromArgb's order: alpha, red, green, blue. A value outside 0 to 255
        ' or a missing child fails the call, and the caller then receives the default Color.
        Return Color.FromArgb(CInt(e.Element("A")), CInt(e.Element("R")), CInt(e.Element("G")), CInt(e.Element("B")))
        Exit Function

err_:
        ShowErrorMessage(Err.Description, "Function ReadColor", "XmlReader.vb")
        Resume Next

    End Function

    Private Function ReadPoint3D(ByVal e As XElement) As Point3D

        On Error GoTo err_

        ' All three coordinates must be present; a missing one fails the call, and Nothing is
        ' returned.
        Return New Point3D(CDbl(e.Element("X")), CDbl(e.Element("Y")), CDbl(e.Element("Z")))
        Exit Function

err_:
        ShowErrorMessage(Err.Description, "Function ReadPoint3D", "XmlReader.vb")
        Resume Next

    End Function

    Private Function ReadPoint4D(ByVal e As XElement) As Point4D

        On Error GoTo err_

        ' As ReadPoint3D, with the added weight W that rational control points carry.
        Return New Point4D(CDbl(e.Element("X")), CDbl(e.Element("Y")), CDbl(e.Element("Z")), CDbl(e.Element("W")))
        Exit Function

err_:
        ShowErrorMessage(Err.Description, "Function ReadPoint4D", "XmlReader.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' Origin, VectorX and VectorY, as CreateXElementForPlane writes them.
    ''' </summary>
    Private Function ReadPlane(ByVal e As XElement) As Plane

        On Error GoTo err_

        ' The axis vectors are stored in the same X/Y/Z form as points, so they are read as points
        ' and copied into Vector3D below.
        Dim vx As Point3D = ReadPoint3D(e.Element("VectorX"))
        Dim vy As Point3D = ReadPoint3D(e.Element("VectorY"))

        ' The Plane is built from origin, X axis and Y axis in that order, matching how the three
        ' children are stored.
        Return New Plane(ReadPoint3D(e.Element("Origin")), New Vector3D(vx.X, vx.Y, vx.Z), New Vector3D(vy.X, vy.Y, vy.Z))
        Exit Function

err_:
        ShowErrorMessage(Err.Description, "Function ReadPlane", "XmlReader.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' The V children in order; an absent element gives an empty array.
    ''' </summary>
    Private Function ReadVertices(ByVal e As XElement) As Point3D()

        On Error GoTo err_

        Dim vertices As New List(Of Point3D)

        ' This test is what gives the empty array for an absent element; each V child must still
        ' hold X, Y and Z.
        If Not e Is Nothing Then
            For Each xV As XElement In e.Elements("V")
                vertices.Add(ReadPoint3D(xV))
            Next
        End If

        Return vertices.ToArray()
        Exit Function

err_:
        ShowErrorMessage(Err.Description, "Function ReadVertices", "XmlReader.vb")
        Resume Next

    End Function

    Private Function ReadCtrlPoints(ByVal e As XElement) As Point4D()

        On Error GoTo err_

        Dim ctrlPoints As New List(Of Point4D)

        ' Unlike ReadVertices there is no Nothing test, so e must be present.
        For Each xV As XElement In e.Elements("V")
            ctrlPoints.Add(ReadPoint4D(xV))
        Next

        Return ctrlPoints.ToArray()
        Exit Function

err_:
        ShowErrorMessage(Err.Description, "Function ReadCtrlPoints", "XmlReader.vb")
        Resume Next

    End Function

    Private Function ReadKnotVector(ByVal e As XElement) As Double()

        On Error GoTo err_

        Dim knots As New List(Of Double)

        For Each xV As XElement In e.Elements("V")
            ' Each V holds a bare knot value, converted through XmlConvert like the other numbers.
            knots.Add(CDbl(xV))
        Next

        Return knots.ToArray()
        Exit Function

err_:
        ShowErrorMessage(Err.Description, "Function ReadKnotVector", "XmlReader.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' DegreeU, KnotVectorU, DegreeV, KnotVectorV (each knot list inside a KnotVectors element) and
    ''' CtrlPoints2, whose count1 and count2 are the upper bounds of the grid and whose V children
    ''' run with the second index fastest.
    ''' </summary>
    Private Function ReadSurface(ByVal e As XElement) As Entity

        On Error GoTo err_

        Dim s As New devDept.Eyeshot.Entities.Surface
        Dim xCtrl As XElement = e.Element("CtrlPoints2")
        ' The attributes are upper bounds, not counts. count1 2 and count2 3 give a 3 by 4 array
        ' of 12 control points.
        Dim ctrlPoints(CInt(xCtrl.Attribute("count1")), CInt(xCtrl.Attribute("count2"))) As Point4D
        Dim count1 As Integer, count2 As Integer

        s.DegreeU = CInt(e.Element("DegreeU"))
        ' The knots sit one level deeper, in a KnotVectors element inside KnotVectorU, the same
        ' shape a Curve element uses.
        s.KnotVectorU = ReadKnotVector(e.Element("KnotVectorU").Element("KnotVectors"))
        s.DegreeV = CInt(e.Element("DegreeV"))
        s.KnotVectorV = ReadKnotVector(e.Element("KnotVectorV").Element("KnotVectors"))

        For Each xV As XElement In xCtrl.Elements("V")
            ' Trace with count2 bound 3: the first four V children fill (0,0) to (0,3). count2
            ' then reaches 4, above the bound, so it wraps to 0 and the fifth V goes to (1,0).
            ctrlPoints(count1, count2) = ReadPoint4D(xV)
            count2 += 1
            If count2 > UBound(ctrlPoints, 2) Then
                count2 = 0
                count1 += 1
            End If
        Next
        ' Cells with no V child, when there are fewer than the grid holds, stay Nothing.
        s.ControlPoints = ctrlPoints

        Return s
        Exit Function

err_:
        ShowErrorMessage(Err.Description, "Function ReadSurface", "XmlReader.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' NatureType, EdgeStyle, Vertices, Triangles and the optional TextureCoordinates. The normals
    ''' of smooth natures are read back onto their triangles.
    ''' </summary>
    Private Function ReadMesh(ByVal e As XElement) As Entity

        On Error GoTo err_

        ' The stored integer is taken as the mesh nature enum.
        Dim nature As Mesh.natureType = CInt(e.Element("NatureType"))
        Dim triangles As New List(Of IndexTriangle)
        Dim textureCoords As New List(Of PointF)
        Dim v1 As Integer, v2 As Integer, v3 As Integer

        For Each xT As XElement In e.Element("Triangles").Elements("Triangle")
            v1 = CInt(xT.Element("V1")) : v2 = CInt(xT.Element("V2")) : v3 = CInt(xT.Element("V3"))
            ' The presence of N1 decides the triangle type. With it, a SmoothTriangle also carries
            ' normal indices N1 to N3; without it, a plain IndexTriangle is used. Both go in the
            ' same list.
            If xT.Element("N1") Is Nothing Then
                triangles.Add(New IndexTriangle(v1, v2, v3))
            Else
                Dim st As New SmoothTriangle(v1, v2, v3)
                st.N1 = CInt(xT.Element("N1")) : st.N2 = CInt(xT.Element("N2")) : st.N3 = CInt(xT.Element("N3"))
                triangles.Add(st)
            End If
        Next

        ' The mesh can only be built once the vertices and all triangles are read, because the
        ' constructor takes them together with the nature.
        Dim m As New Mesh(ReadVertices(e.Element("Vertices")), triangles.ToArray(), nature)

        m.EdgeStyle = CInt(e.Element("EdgeStyle"))
        ' With no TextureCoordinates element, TextureCoords is left as the constructor set it.
        If Not e.Element("TextureCoordinates") Is Nothing Then
            For Each xP As XElement In e.Element("TextureCoordinates").Elements("TextureCoordinatePoint")
                textureCoords.Add(New PointF(CSng(xP.Element("X")), CSng(xP.Element("Y"))))
            Next
            m.TextureCoords = textureCoords.ToArray()
        End If

        Return m
        Exit Function

err_:
        ShowErrorMessage(Err.Description, "Function ReadMesh", "XmlReader.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' SolidType, the optional Mapping and the SolidPortions, each with EdgeDatas, Faces, Cycles,
    ''' Vertices and Id in index order.
    ''' </summary>
    Private Function ReadSolid(ByVal e As XElement) As Entity

        On Error GoTo err_

        ' Stays Nothing when there is no Mapping element, and is passed to the Solid constructor
        ' that way.
        Dim mapping As devDept.Graphics.TextureMapping = Nothing
        Dim portions As New List(Of Solid.Portion)
        Dim xMapping As XElement = e.Element("Mapping")

        If Not xMapping Is Nothing Then
            mapping = New devDept.Graphics.TextureMapping
            mapping.MappingMode = CInt(xMapping.Element("MappingMode"))
            mapping.ScaleX = CDbl(xMapping.Element("ScaleX"))
            mapping.ScaleY = CDbl(xMapping.Element("ScaleY"))
            mapping.Max = ReadPoint3D(xMapping.Element("Max"))
            mapping.Min = ReadPoint3D(xMapping.Element("Min"))
        End If

        ' Each portion keeps its EdgeDatas, Faces and Cycles in document order. The integer links
        ' inside them are stored as read, and nothing here checks them against the array lengths.
        For Each xPortion As XElement In e.Element("SolidPortions").Elements("SolidPortion")
            Dim portion As New Solid.Portion
            Dim edgeDatas As New List(Of Solid.EdgeData)
            Dim faces As New List(Of Solid.Face)
            Dim cycles As New List(Of Solid.Cycle)

            For Each xE As XElement In xPortion.Element("EdgeDatas").Elements("EdgeData")
                Dim ed As New Solid.EdgeData
                ed.Type = CInt(xE.Element("Type"))
                ed.BeginVertex = CInt(xE.Element("BeginVertex"))
                ed.EndVertex = CInt(xE.Element("EndVertex"))
                ed.PreviousEdge = CInt(xE.Element("PreviousEdge"))
                ed.NextEdge = CInt(xE.Element("NextEdge"))
                ed.PreviousFace = CInt(xE.Element("PreviousFace"))
                ed.NextFace = CInt(xE.Element("NextFace"))
                ed.Angle = CDbl(xE.Element("Angle"))
                edgeDatas.Add(ed)
            Next

            For Each xF As XElement In xPortion.Element("Faces").Elements("Face")
                Dim f As New Solid.Face
                f.FaceLabel = CInt(xF.Element("FaceLabel"))
                ' FirstContour is read from the element named FaceContour, so a writer change must
                ' keep that name.
                f.FirstContour = CInt(xF.Element("FaceContour"))
                faces.Add(f)
            Next

            For Each xC As XElement In xPortion.Element("Cycles").Elements("Cycle")
                Dim c As New Solid.Cycle
                c.FirstEdge = CInt(xC.Element("FirstEdge"))
                c.NextContour = CInt(xC.Element("NextContour"))
                cycles.Add(c)
            Next

            portion.EdgeDatas = edgeDatas.ToArray()
            portion.Faces = faces.ToArray()
            portion.Cycles = cycles.ToArray()
            ' ReadVertices returns an empty array for a portion with no Vertices element.
            portion.Vertices = ReadVertices(xPortion.Element("Vertices"))
            portions.Add(portion)
        Next

        ' SolidType, the mapping and the portions are only combined here, once every portion is
        ' complete.
        Return New Solid(CInt(e.Element("SolidType")), mapping, portions.ToArray())
        Exit Function

err_:
        ShowErrorMessage(Err.Description, "Function ReadSolid", "XmlReader.vb")
        Resume Next

    End Function

End Class
