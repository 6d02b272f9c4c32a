' Turns the materials and entities of an Eyeshot viewport into one XML document and saves it to
' the path given at construction. SaveViewport builds a ViewportLayout root with a Materials list
' followed by an Entities list. It hands each material and each entity to an overloaded
' WriteElement. The entity overload picks a per-type builder by exact runtime type name. Each
' builder writes its type-specific children through small shared helpers for points, planes,
' intervals, knot vectors and arrays, then appends the shared colour, material and line style
' fields through AddCommonData. Every routine sends runtime errors to ShowErrorMessage and then
' resumes at the following statement instead of leaving the routine.
Imports System.IO
Imports System.Drawing.Imaging

''' <summary>
''' The only state is the output path, so one instance can be used for any number of saves to that
''' same file.
''' </summary>
Public Class XmlWriter

    Dim fileName As String

    ''' <summary>
    ''' Only stores the path. Nothing is opened or checked until SaveViewport runs.
    ''' </summary>
    Public Sub New(ByVal fileName As String)
        MyClass.fileName = fileName
    End Sub

    ''' <summary>
    ''' Builds the whole document in memory and writes it once at the end with XDocument.Save, which
    ''' creates or overwrites the file. With bSelect True, only entities whose Selected flag is set
    ''' are written. Materials are written in full either way, so a saved selection can list
    ''' materials that none of its entities name.
    ''' </summary>
    Public Sub SaveViewport(ByVal v As devDept.Eyeshot.ViewportLayout, ByVal bSelect As Boolean)

        ' Any runtime error jumps to err_. That handler reports the error and resumes with the
        ' statement after the one that failed, so the sub does not end early.
        On Error GoTo err_

        ' Only a Nothing path is turned away here. An empty or unwritable path passes this check
        ' and fails later at Save, which also goes through the handler.
        If fileName Is Nothing = False Then
            Dim xDoc As New XDocument()

            ' viewport root
            Dim xViewport = New XElement("ViewportLayout")

            ' materials
            Dim xMaterials = New XElement("Materials")
            ' The GetKey result is passed in separately and becomes the material's Name element,
            ' because the Material object itself is written without it.
            For Each m As devDept.Graphics.Material In v.Materials
                xMaterials.Add(WriteElement(m.GetKey(), m))
            Next
            xViewport.Add(xMaterials)

            ' entities
            Dim xEntities = New XElement("Entities")
            For Each ent As devDept.Eyeshot.Entities.Entity In v.Entities
                ' When bSelect is False, every entity is written whatever its selection state.
                ' WriteElement returns Nothing for types it does not handle, and XElement.Add
                ' ignores Nothing, so such entities leave no element at all in the output.
                If bSelect Then
                    If ent.Selected Then
                        xEntities.Add(WriteElement(ent))
                    End If
                Else
                    xEntities.Add(WriteElement(ent))
                End If
            Next
            xViewport.Add(xEntities)
            ' The document has a single root. Materials must be added to it before Entities to
            ' keep that order in the file.
            xDoc.Add(xViewport)
            xDoc.Save(fileName)
        Else
            ' Reached only when fileName is Nothing. This Throw is caught by the err_ handler of
            ' this same sub, so the caller gets the message from ShowErrorMessage rather than an
            ' exception, and nothing is saved.
            Throw New ApplicationException("File not found: " + fileName)
        End If

        Exit Sub

err_:
        ShowErrorMessage(Err.Description, "Sub SaveViewport", "XmlWriter.vb")
        ' For an error raised inside the Materials or Entities loop, resuming means carrying on
        ' with the next item. Save is then still called with whatever was built.
        Resume Next

    End Sub

    ''' <summary>
    ''' Dispatches on the full runtime type name, so only exact matches are written. A subclass of a
    ''' listed type, or any other entity type, falls through to Return Nothing. The four surface
    ''' type names share one builder, which casts to Surface and writes them all under the same
    ''' Surface element name, so the saved element does not record which of the four it was.
    ''' </summary>
    Private Function WriteElement(ByVal entity As devDept.Eyeshot.Entities.Entity) As XElement

        On Error GoTo err_

        Select Case entity.GetType().ToString()
            Case "devDept.Eyeshot.Entities.Point"
                Return CreateXElementForPoint(entity)
            Case "devDept.Eyeshot.Entities.Line"
                Return CreateXElementForLine(entity)
            Case "devDept.Eyeshot.Entities.LinearPath"
                Return CreateXElementForLinearPath(entity)
            Case "devDept.Eyeshot.Entities.Circle"
                Return CreateXElementForCircle(entity)
            Case "devDept.Eyeshot.Entities.Arc"
                Return CreateXElementForArc(entity)
            Case "devDept.Eyeshot.Entities.LinearDim"
                Return CreateXElementForLinearDim(entity)
            Case "devDept.Eyeshot.Entities.RadialDim"
                Return CreateXElementForRadialDim(entity)
            Case "devDept.Eyeshot.Entities.DiametricDim"
                Return CreateXElementForDiametricDim(entity)
            Case "devDept.Eyeshot.Entities.Ellipse"
                Return CreateXElementForEllipse(entity)
            Case "devDept.Eyeshot.Entities.EllipticalArc"
                Return CreateXElementForEllipticalArc(entity)
            Case "devDept.Eyeshot.Entities.Curve"
                Return CreateXElementForCurve(entity)
            Case "devDept.Eyeshot.Entities.AngularDim"
                Return CreateXElementForAngularDim(entity)
            Case "devDept.Eyeshot.Entities.ToroidalSurface", _
                 "devDept.Eyeshot.Entities.PlanarSurface", _
                 "devDept.Eyeshot.Entities.CylindricalSurface", _
                 "devDept.Eyeshot.Entities.Surface"
                Return CreateXElementForSurface(entity)
            Case "devDept.Eyeshot.Entities.Mesh"
                Return CreateXElementForMesh(entity)
            Case "devDept.Eyeshot.Entities.Solid"
                Return CreateXElementForSolid(entity)
        End Select

        ' Every handled case returns above, so this line runs only for type names missing from the
        ' list. Supporting a new entity type means adding both a Case here and a builder below.
        Return Nothing
        Exit Function

err_:
        ShowErrorMessage(Err.Description, "Function WriteElement", "XmlWriter.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' Writes Name, then the Ambient, Diffuse and Specular colours as R, G, B, A children, then
    ''' Minify, Description, Shininess and Environment. After those come an optional Texture and an
    ''' optional EnvironmentMappingImage. MinifyingFunction goes through CInt, so it is stored as a
    ''' number rather than a name.
    ''' </summary>
    Private Function WriteElement(ByVal materialName As String, ByVal material As devDept.Graphics.Material) As XElement

        On Error GoTo err_

        Dim xMaterial = New XElement("Material")

        Dim xName = New XElement("Name", materialName)
        xMaterial.Add(xName)

        Dim xAmbient = New XElement("Ambient", _
                                    New XElement("R", material.Ambient.R), _
                                    New XElement("G", material.Ambient.G), _
                                    New XElement("B", material.Ambient.B), _
                                    New XElement("A", material.Ambient.A))
        xMaterial.Add(xAmbient)

        Dim xDiffuse = New XElement("Diffuse", _
                                    New XElement("R", material.Diffuse.R), _
                                    New XElement("G", material.Diffuse.G), _
                                    New XElement("B", material.Diffuse.B), _
                                    New XElement("A", material.Diffuse.A))
        xMaterial.Add(xDiffuse)

        Dim xSpecular = New XElement("Specular", _
                                     New XElement("R", material.Specular.R), _
                                     New XElement("G", material.Specular.G), _
                                     New XElement("B", material.Specular.B), _
                                     New XElement("A", material.Specular.A))
        xMaterial.Add(xSpecular)

        Dim xMinify = New XElement("Minify", CInt(material.MinifyingFunction))
        xMaterial.Add(xMinify)

        Dim xDescription = New XElement("Description", material.Description)
        xMaterial.Add(xDescription)

        Dim xShininess = New XElement("Shininess", material.Shininess)
        xMaterial.Add(xShininess)

        Dim xEnvironment = New XElement("Environment", material.Environment)
        xMaterial.Add(xEnvironment)

        Dim xTexture As XElement
        ' The texture image is encoded as PNG into this stream. The environment image below gets a
        ' new stream of its own, so the two encodings never share a buffer.
        Dim stream = New MemoryStream()
        If material.TextureImage Is Nothing = False Then
            ' GetBuffer returns the stream's whole internal array, which can be longer than the
            ' bytes written. Length records how many leading bytes are the PNG. For example, a
            ' 1000-byte PNG held in a 1024-byte buffer is stored with Length 1000 and 1024
            ' Base64-encoded bytes.
            material.TextureImage.Save(stream, ImageFormat.Png)
            xTexture = New XElement("Texture", _
                                    New XElement("Length", stream.Length), _
                                    New XElement("Bytes", Convert.ToBase64String(stream.GetBuffer())))
            xMaterial.Add(xTexture)
        End If

        ' Same Length and Bytes layout as Texture, under its own element name, and written only
        ' when an environment mapping image is set.
        If material.EnvironmentMappingImage Is Nothing = False Then
            stream = New MemoryStream()
            material.EnvironmentMappingImage.Save(stream, ImageFormat.Png)
            xTexture = New XElement("EnvironmentMappingImage", _
                                    New XElement("Length", stream.Length), _
                                    New XElement("Bytes", Convert.ToBase64String(stream.GetBuffer())))
            xMaterial.Add(xTexture)
        End If

        Return xMaterial
        Exit Function

err_:
        ShowErrorMessage(Err.Description, "Function WriteElement", "XmlWriter.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' Appends the properties every entity type shares after the type-specific children the caller
    ''' already added, so these fields come last in each entity element. ColorMethod and
    ''' LineTypeMethod go through CInt and are stored as integers.
    ''' </summary>
    Private Sub AddCommonData(ByVal entity As devDept.Eyeshot.Entities.Entity, ByVal entityXElement As XElement)

        On Error GoTo err_

        Dim xColorMethod = New XElement("ColorMethod", CInt(entity.ColorMethod))
        entityXElement.Add(xColorMethod)

        Dim xColor = New XElement("Color", _
                                  New XElement("R", entity.Color.R), _
                                  New XElement("G", entity.Color.G), _
                                  New XElement("B", entity.Color.B), _
                                  New XElement("A", entity.Color.A))
        entityXElement.Add(xColor)

        Dim xMaterialName = New XElement("MaterialName", entity.MaterialName)
        entityXElement.Add(xMaterialName)

        Dim xLineWeight = New XElement("LineWeight", entity.LineWeight)
        entityXElement.Add(xLineWeight)

        Dim xVisible = New XElement("Visible", entity.Visible)
        entityXElement.Add(xVisible)

        Dim xLineTypeMethod = New XElement("LineTypeMethod", CInt(entity.LineTypeMethod))
        entityXElement.Add(xLineTypeMethod)

        ' LineTypeName is left out when it is null or empty, so a reader has to treat a missing
        ' element as no name. Every other field in this sub is written unconditionally.
        If String.IsNullOrEmpty(entity.LineTypeName) = False Then
            Dim xLineTypeName = New XElement("LineTypeName", entity.LineTypeName)
            entityXElement.Add(xLineTypeName)
        End If

        Dim xLineTypeScale = New XElement("LineTypeScale", entity.LineTypeScale)
        entityXElement.Add(xLineTypeScale)

        Exit Sub

err_:
        ShowErrorMessage(Err.Description, "Sub AddCommonData", "XmlWriter.vb")
        Resume Next

    End Sub

    ''' <summary>
    ''' A point entity is stored as its StartPoint only, under a Point child with X, Y and Z, inside
    ''' the Point entity element.
    ''' </summary>
    Private Function CreateXElementForPoint(ByVal entity As devDept.Eyeshot.Entities.Entity) As XElement

        On Error GoTo err_

        ' TryCast yields Nothing on a mismatch. WriteElement calls this builder only after
        ' matching the exact type name, so the cast succeeds on that path. The same holds for
        ' every entity builder below.
        Dim p = TryCast(entity, devDept.Eyeshot.Entities.Point)
        Dim pointEntity = New XElement("Point", CreateXElementForPoint3D(p.StartPoint, "Point"))

        AddCommonData(p, pointEntity)

        Return pointEntity
        Exit Function

err_:
        ShowErrorMessage(Err.Description, "Function CreateXElementForPoint", "XmlWriter.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' A linear path is stored as its vertex list alone. The count attribute on Vertices gives the
    ''' number of V children that follow.
    ''' </summary>
    Private Function CreateXElementForLinearPath(ByVal entity As devDept.Eyeshot.Entities.Entity) As XElement

        On Error GoTo err_

        Dim lp = TryCast(entity, devDept.Eyeshot.Entities.LinearPath)
        Dim linearPath = New XElement("LinearPath", _
                                     CreateXElementForVertices(lp.Vertices))

        AddCommonData(lp, linearPath)

        Return linearPath
        Exit Function

err_:
        ShowErrorMessage(Err.Description, "Function CreateXElementForLinearPath", "XmlWriter.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' Only the two endpoints are stored, as StartPoint and EndPoint, each with X, Y and Z.
    ''' </summary>
    Private Function CreateXElementForLine(ByVal entity As devDept.Eyeshot.Entities.Entity) As XElement

        On Error GoTo err_

        Dim l = TryCast(entity, devDept.Eyeshot.Entities.Line)
        Dim lineEntity = New XElement("Line", CreateXElementForPoint3D(l.StartPoint, "StartPoint"), _
                                         CreateXElementForPoint3D(l.EndPoint, "EndPoint"))

        AddCommonData(l, lineEntity)

        Return lineEntity
        Exit Function

err_:
        ShowErrorMessage(Err.Description, "Function CreateXElementForLine", "XmlWriter.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' Writes DegreeU, the U knots, DegreeV, the V knots and the control point grid, in that order.
    ''' Each KnotVectorU or KnotVectorV element wraps a KnotVectors element, so the knot values sit
    ''' one level deeper than the degree values.
    ''' </summary>
    Private Function CreateXElementForSurface(ByVal entity As devDept.Eyeshot.Entities.Entity) As XElement

        On Error GoTo err_

        Dim s = TryCast(entity, devDept.Eyeshot.Entities.Surface)
        Dim surface = New XElement("Surface")

        surface.Add(New XElement("DegreeU", s.DegreeU))
        surface.Add(New XElement("KnotVectorU", CreateXElementForKnotVector(s.KnotVectorU)))
        surface.Add(New XElement("DegreeV", s.DegreeV))
        surface.Add(New XElement("KnotVectorV", CreateXElementForKnotVector(s.KnotVectorV)))
        surface.Add(CreateXElementForCtrlPoints2(s.ControlPoints))

        AddCommonData(s, surface)

        Return surface
        Exit Function

err_:
        ShowErrorMessage(Err.Description, "Function CreateXElementForSurface", "XmlWriter.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' The insertion point is written under the name Center. It is followed by the plane, both
    ''' extension line points, the dimension line position and Height.
    ''' </summary>
    Private Function CreateXElementForAngularDim(ByVal entity As devDept.Eyeshot.Entities.Entity) As XElement

        On Error GoTo err_

        Dim angularDim = TryCast(entity, devDept.Eyeshot.Entities.AngularDim)
        Dim e = New XElement("AngularDim")

        e.Add(CreateXElementForPoint3D(angularDim.InsertionPoint, "Center"))
        e.Add(CreateXElementForPlane(angularDim.Plane))
        e.Add(CreateXElementForPoint3D(angularDim.ExtLine1, "ExtLine1"))
        e.Add(CreateXElementForPoint3D(angularDim.ExtLine2, "ExtLine2"))
        e.Add(CreateXElementForPoint3D(angularDim.DimLinePosition, "DimLinePosition"))
        e.Add(New XElement("Height", angularDim.Height))

        AddCommonData(angularDim, e)

        Return e
        Exit Function

err_:
        ShowErrorMessage(Err.Description, "Function CreateXElementForAngularDim", "XmlWriter.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' Domain holds the parameter interval as t0 and t1. Circle and Arc produce the same child
    ''' layout and differ only in element name.
    ''' </summary>
    Private Function CreateXElementForCircle(ByVal entity As devDept.Eyeshot.Entities.Entity) As XElement

        On Error GoTo err_

        Dim circle = TryCast(entity, devDept.Eyeshot.Entities.Circle)
        Dim e = New XElement("Circle")

        e.Add(CreateXElementForInterval(circle.Domain, "Domain"))
        e.Add(CreateXElementForPoint3D(circle.Center, "Center"))
        e.Add(CreateXElementForPlane(circle.Plane))
        e.Add(New XElement("Radius", circle.Radius))

        AddCommonData(circle, e)

        Return e
        Exit Function

err_:
        ShowErrorMessage(Err.Description, "Function CreateXElementForCircle", "XmlWriter.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' RadiusX and RadiusY take the place of the single Radius of Circle. The Domain, Center, Plane
    ''' order is kept.
    ''' </summary>
    Private Function CreateXElementForEllipse(ByVal entity As devDept.Eyeshot.Entities.Entity) As XElement

        On Error GoTo err_

        Dim ellipse = TryCast(entity, devDept.Eyeshot.Entities.Ellipse)
        Dim e = New XElement("Ellipse")

        e.Add(CreateXElementForInterval(ellipse.Domain, "Domain"))
        e.Add(CreateXElementForPoint3D(ellipse.Center, "Center"))
        e.Add(CreateXElementForPlane(ellipse.Plane))
        e.Add(New XElement("RadiusX", ellipse.RadiusX))
        e.Add(New XElement("RadiusY", ellipse.RadiusY))

        AddCommonData(ellipse, e)

        Return e
        Exit Function

err_:
        ShowErrorMessage(Err.Description, "Function CreateXElementForEllipse", "XmlWriter.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' Same children in the same order as Ellipse. Only the element name tells the two apart.
    ''' </summary>
    Private Function CreateXElementForEllipticalArc(ByVal entity As devDept.Eyeshot.Entities.Entity) As XElement

        On Error GoTo err_

        Dim ea = TryCast(entity, devDept.Eyeshot.Entities.EllipticalArc)
        Dim e = New XElement("EllipticalArc")

        e.Add(CreateXElementForInterval(ea.Domain, "Domain"))
        e.Add(CreateXElementForPoint3D(ea.Center, "Center"))
        e.Add(CreateXElementForPlane(ea.Plane))
        e.Add(New XElement("RadiusX", ea.RadiusX))
        e.Add(New XElement("RadiusY", ea.RadiusY))

        AddCommonData(ea, e)

        Return e
        Exit Function

err_:
        ShowErrorMessage(Err.Description, "Function CreateXElementForEllipticalArc", "XmlWriter.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' No start or end angle is written. Beyond Center, Plane and Radius, the only other data
    ''' stored is the Domain interval.
    ''' </summary>
    Private Function CreateXElementForArc(ByVal entity As devDept.Eyeshot.Entities.Entity) As XElement

        On Error GoTo err_

        Dim arc = TryCast(entity, devDept.Eyeshot.Entities.Arc)
        Dim e = New XElement("Arc")

        e.Add(CreateXElementForInterval(arc.Domain, "Domain"))
        e.Add(CreateXElementForPoint3D(arc.Center, "Center"))
        e.Add(CreateXElementForPlane(arc.Plane))
        e.Add(New XElement("Radius", arc.Radius))

        AddCommonData(arc, e)

        Return e
        Exit Function

err_:
        ShowErrorMessage(Err.Description, "Function CreateXElementForArc", "XmlWriter.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' Writes the control points with X, Y, Z and W, then the knots, then Degree. Under the
    ''' standard NURBS relation, the knot count equals the control point count plus the degree plus
    ''' one. For example, 4 control points of degree 3 give 8 knots, which lets a reader check the
    ''' saved counts.
    ''' </summary>
    Private Function CreateXElementForCurve(ByVal entity As devDept.Eyeshot.Entities.Entity) As XElement

        On Error GoTo err_

        Dim curve = TryCast(entity, devDept.Eyeshot.Entities.Curve)
        Dim e = New XElement("Curve", CreateXElementForCtrlPoints(curve.ControlPoints), _
                                      CreateXElementForKnotVector(curve.KnotVector))

        e.Add(New XElement("Degree", curve.Degree))

        AddCommonData(curve, e)

        Return e
        Exit Function

err_:
        ShowErrorMessage(Err.Description, "Function CreateXElementForCurve", "XmlWriter.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' The count attribute is the array length, and one V child follows per knot. For an empty
    ''' array, UBound is -1, so the loop does not run and count is 0. A Nothing array raises an
    ''' error on Length, which goes to the handler.
    ''' </summary>
    Private Function CreateXElementForKnotVector(ByVal KnotVector() As Double) As XElement

        On Error GoTo err_

        Dim knotVectors = New XElement("KnotVectors", _
                                      New XAttribute("count", KnotVector.Length))

        Dim i As Long = 0
        For i = 0 To UBound(KnotVector)
            knotVectors.Add(New XElement("V", KnotVector(i)))
        Next

        Return knotVectors
        Exit Function

err_:
        ShowErrorMessage(Err.Description, "Function CreateXElementForKnotVector", "XmlWriter.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' Stored with Radius rather than a diameter, and with the insertion point written as Center.
    ''' The layout is identical to RadialDim, so only the element name tells the two apart.
    ''' </summary>
    Private Function CreateXElementForDiametricDim(ByVal entity As devDept.Eyeshot.Entities.Entity) As XElement

        On Error GoTo err_

        Dim diametricDim = TryCast(entity, devDept.Eyeshot.Entities.DiametricDim)
        Dim e = New XElement("DiametricDim")

        e.Add(CreateXElementForPlane(diametricDim.Plane))
        e.Add(CreateXElementForPoint3D(diametricDim.InsertionPoint, "Center"))
        e.Add(New XElement("Radius", diametricDim.Radius))
        e.Add(CreateXElementForPoint3D(diametricDim.DimLinePosition, "DimLinePosition"))
        e.Add(New XElement("Height", diametricDim.Height))

        AddCommonData(entity, e)

        Return e
        Exit Function

err_:
        ShowErrorMessage(Err.Description, "Function CreateXElementForDiametricDim", "XmlWriter.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' Children are Plane, Center (from InsertionPoint), Radius, DimLinePosition and Height, in the
    ''' same order DiametricDim uses.
    ''' </summary>
    Private Function CreateXElementForRadialDim(ByVal entity As devDept.Eyeshot.Entities.Entity) As XElement

        On Error GoTo err_

        Dim radialDim = TryCast(entity, devDept.Eyeshot.Entities.RadialDim)
        Dim e = New XElement("RadialDim")

        e.Add(CreateXElementForPlane(radialDim.Plane))
        e.Add(CreateXElementForPoint3D(radialDim.InsertionPoint, "Center"))
        e.Add(New XElement("Radius", radialDim.Radius))
        e.Add(CreateXElementForPoint3D(radialDim.DimLinePosition, "DimLinePosition"))
        e.Add(New XElement("Height", radialDim.Height))

        AddCommonData(entity, e)

        Return e
        Exit Function

err_:
        ShowErrorMessage(Err.Description, "Function CreateXElementForRadialDim", "XmlWriter.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' Like AngularDim but without a Center, and with Plane written first instead of second.
    ''' </summary>
    Private Function CreateXElementForLinearDim(ByVal entity As devDept.Eyeshot.Entities.Entity) As XElement

        On Error GoTo err_

        Dim linearDim = TryCast(entity, devDept.Eyeshot.Entities.LinearDim)
        Dim e = New XElement("LinearDim")

        e.Add(CreateXElementForPlane(linearDim.Plane))
        e.Add(CreateXElementForPoint3D(linearDim.ExtLine1, "ExtLine1"))
        e.Add(CreateXElementForPoint3D(linearDim.ExtLine2, "ExtLine2"))
        e.Add(CreateXElementForPoint3D(linearDim.DimLinePosition, "DimLinePosition"))
        e.Add(New XElement("Height", linearDim.Height))

        AddCommonData(entity, e)

        Return e
        Exit Function

err_:
        ShowErrorMessage(Err.Description, "Function CreateXElementForLinearDim", "XmlWriter.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' A plane is stored as its origin and its X and Y axes, named VectorX and VectorY, each with
    ''' X, Y and Z children. No third axis is written.
    ''' </summary>
    Private Function CreateXElementForPlane(ByVal plane As devDept.Geometry.Plane) As XElement

        On Error GoTo err_

        Dim ePlane = New XElement("Plane", CreateXElementForPoint3D(plane.Origin, "Origin"), _
                                           CreateXElementForPoint3D(plane.AxisX, "VectorX"), _
                                           CreateXElementForPoint3D(plane.AxisY, "VectorY"))

        Return ePlane
        Exit Function

err_:
        ShowErrorMessage(Err.Description, "Function CreateXElementForPlane", "XmlWriter.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' The element name comes from the caller, so the same t0 and t1 pair can appear under Domain
    ''' or any other name.
    ''' </summary>
    Private Function CreateXElementForInterval(ByVal i As devDept.Geometry.Interval, ByVal name As String) As XElement

        On Error GoTo err_

        Dim eInterval = New XElement(name, _
                                     New XElement("t0", i.t0), _
                                     New XElement("t1", i.t1))

        Return eInterval
        Exit Function

err_:
        ShowErrorMessage(Err.Description, "Function CreateXElementForInterval", "XmlWriter.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' Every 3D location in the file has this shape: an element named by the caller with X, Y and Z
    ''' children. List items reuse the name V, so the parent element decides what a V holds.
    ''' </summary>
    Private Function CreateXElementForPoint3D(ByVal p As devDept.Geometry.Point3D, ByVal pointName As String) As XElement

        On Error GoTo err_

        Dim eP = New XElement(pointName, _
                              New XElement("X", p.X), _
                              New XElement("Y", p.Y), _
                              New XElement("Z", p.Z))

        Return eP
        Exit Function

err_:
        ShowErrorMessage(Err.Description, "Function CreateXElementForPoint3D", "XmlWriter.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' Adds a fourth child, W, to the Point3D shape. Curve and surface control points are written
    ''' through this.
    ''' </summary>
    Private Function CreateXElementForPoint4D(ByVal p As devDept.Geometry.Point4D, ByVal pointName As String) As XElement

        On Error GoTo err_

        Dim eP = New XElement(pointName, _
                              New XElement("X", p.X), _
                              New XElement("Y", p.Y), _
                              New XElement("Z", p.Z), _
                              New XElement("W", p.W))

        Return eP
        Exit Function

err_:
        ShowErrorMessage(Err.Description, "Function CreateXElementForPoint4D", "XmlWriter.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' Two-coordinate form, used only for mesh texture coordinates.
    ''' </summary>
    Private Function CreateXElementForPointF(ByVal p As System.Drawing.PointF, ByVal pointName As String) As XElement

        On Error GoTo err_

        Dim e = New XElement(pointName, _
                             New XElement("X", p.X), _
                             New XElement("Y", p.Y))

        Return e
        Exit Function

err_:
        ShowErrorMessage(Err.Description, "Function CreateXElementForPointF", "XmlWriter.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' Used for linear paths, meshes and solid portions alike. The count attribute equals the array
    ''' length, and items are written as V elements in array order.
    ''' </summary>
    Private Function CreateXElementForVertices(ByVal vertices() As devDept.Geometry.Point3D) As XElement

        On Error GoTo err_

        Dim verticesElement = New XElement("Vertices", New XAttribute("count", vertices.Length))

        For Each p As devDept.Geometry.Point3D In vertices
            verticesElement.Add(CreateXElementForPoint3D(p, "V"))
        Next

        Return verticesElement
        Exit Function

err_:
        ShowErrorMessage(Err.Description, "Function CreateXElementForVertices", "XmlWriter.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' One-dimensional control point list for curves. Count is the array length, followed by one
    ''' four-coordinate V per point.
    ''' </summary>
    Private Function CreateXElementForCtrlPoints(ByVal CtrlPoints() As devDept.Geometry.Point4D) As XElement

        On Error GoTo err_

        Dim verticesElement = New XElement("CtrlPoints", New XAttribute("count", CtrlPoints.Length))

        For Each p As devDept.Geometry.Point4D In CtrlPoints
            verticesElement.Add(CreateXElementForPoint4D(p, "V"))
        Next

        Return verticesElement
        Exit Function

err_:
        ShowErrorMessage(Err.Description, "Function CreateXElementForCtrlPoints", "XmlWriter.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' Writes a two-dimensional grid row by row: the outer loop runs over the first index and the
    ''' inner loop over the second. V children therefore appear as (0,0), (0,1) up to the last
    ''' second index, then (1,0) and so on. The count1 and count2 attributes hold UBound values, the
    ''' highest index rather than the length, so a 3-by-4 grid is written with count1 2, count2 3
    ''' and 12 V children.
    ''' </summary>
    Private Function CreateXElementForCtrlPoints2(ByVal CtrlPoints(,) As devDept.Geometry.Point4D) As XElement

        On Error GoTo err_

        Dim count1, count2 As Integer
        Dim verticesElement = New XElement("CtrlPoints2", _
                                           New XAttribute("count1", UBound(CtrlPoints, 1)), _
                                           New XAttribute("count2", UBound(CtrlPoints, 2)))

        For count1 = 0 To UBound(CtrlPoints, 1)
            For count2 = 0 To UBound(CtrlPoints, 2)
                verticesElement.Add(CreateXElementForPoint4D(CtrlPoints(count1, count2), "V"))
            Next
        Next

        Return verticesElement
        Exit Function

err_:
        ShowErrorMessage(Err.Description, "Function CreateXElementForCtrlPoints2", "XmlWriter.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' NatureType is written ahead of the triangles because the nature decides which extra fields
    ''' each Triangle carries. TextureCoordinates is present only when the mesh has texture
    ''' coordinates.
    ''' </summary>
    Private Function CreateXElementForMesh(ByVal entity As devDept.Eyeshot.Entities.Entity) As XElement

        On Error GoTo err_

        Dim m = TryCast(entity, devDept.Eyeshot.Entities.Mesh)
        Dim xMesh = New XElement("Mesh", _
                                 New XElement("NatureType", CInt(m.MeshNature)), _
                                 New XElement("EdgeStyle", CInt(m.EdgeStyle)))
        xMesh.Add(CreateXElementForVertices(m.Vertices))
        xMesh.Add(CreateXElementForTriangles(m.Triangles, m.MeshNature))

        If m.TextureCoords Is Nothing = False Then
            xMesh.Add(CreateXElementForTextureCoords(m.TextureCoords))
        End If

        AddCommonData(m, xMesh)

        Return xMesh
        Exit Function

err_:
        ShowErrorMessage(Err.Description, "Function CreateXElementForMesh", "XmlWriter.vb")
        Resume Next

    End Function

    Private Function CreateXElementForTextureCoords(ByVal textureCoordinates() As System.Drawing.PointF) As XElement

        On Error GoTo err_

        Dim xTextureCoordinates = New XElement("TextureCoordinates", New XAttribute("count", textureCoordinates.Length))

        For Each ta As System.Drawing.PointF In textureCoordinates
            xTextureCoordinates.Add(CreateXElementForPointF(ta, "TextureCoordinatePoint"))
        Next

        Return xTextureCoordinates
        Exit Function

err_:
        ShowErrorMessage(Err.Description, "Function CreateXElementForTextureCoords", "XmlWriter.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' Every triangle gets its three vertex indices, V1 to V3. The mesh nature then selects extra
    ''' fields by converting each triangle to the class that nature implies, so all triangles in one
    ''' mesh carry the same set of children.
    ''' </summary>
    Private Function CreateXElementForTriangles(ByVal triangles() As devDept.Geometry.IndexTriangle, ByVal nature As devDept.Eyeshot.Entities.Mesh.natureType) As XElement

        On Error GoTo err_

        Dim xTriangles = New XElement("Triangles", New XAttribute("count", triangles.Length))

        For Each tr As devDept.Geometry.IndexTriangle In triangles

            Dim xTriangle = New XElement("Triangle", _
                                         New XElement("V1", tr.V1), _
                                         New XElement("V2", tr.V2), _
                                         New XElement("V3", tr.V3))

            ' VB Case branches do not fall through, so Standard and DistinctConvexPolys add
            ' nothing beyond V1 to V3. PerPolyColors adds R, G, B; Rich adds T1 to T3; Smooth and
            ' PerNodeColorsSmooth add N1 to N3; PerNodeColors adds R, G, B and N1 to N3;
            ' RichSmooth adds T1 to T3 and N1 to N3.
            Select Case nature
                Case devDept.Eyeshot.Entities.Mesh.natureType.DistinctConvexPolys
                Case devDept.Eyeshot.Entities.Mesh.natureType.Standard
                Case devDept.Eyeshot.Entities.Mesh.natureType.PerPolyColors
                    ' CType needs the triangle to actually be a ColorTriangle under this nature.
                    ' Otherwise the conversion raises an error, which goes to the handler of this
                    ' function.
                    Dim ct = CType(tr, devDept.Geometry.ColorTriangle)
                    xTriangle.Add(New XElement("R", ct.R))
                    xTriangle.Add(New XElement("G", ct.G))
                    xTriangle.Add(New XElement("B", ct.B))
                Case devDept.Eyeshot.Entities.Mesh.natureType.Rich
                    Dim rt = CType(tr, devDept.Geometry.RichTriangle)
                    xTriangle.Add(New XElement("T1", rt.T1))
                    xTriangle.Add(New XElement("T2", rt.T2))
                    xTriangle.Add(New XElement("T3", rt.T3))
                Case devDept.Eyeshot.Entities.Mesh.natureType.PerNodeColorsSmooth, _
                        devDept.Eyeshot.Entities.Mesh.natureType.Smooth
                    Dim st = CType(tr, devDept.Geometry.SmoothTriangle)
                    xTriangle.Add(New XElement("N1", st.N1))
                    xTriangle.Add(New XElement("N2", st.N2))
                    xTriangle.Add(New XElement("N3", st.N3))
                Case devDept.Eyeshot.Entities.Mesh.natureType.PerNodeColors
                    Dim pnct = CType(tr, devDept.Geometry.ColorSmoothTriangle)
                    xTriangle.Add(New XElement("R", pnct.R))
                    xTriangle.Add(New XElement("G", pnct.G))
                    xTriangle.Add(New XElement("B", pnct.B))
                    xTriangle.Add(New XElement("N1", pnct.N1))
                    xTriangle.Add(New XElement("N2", pnct.N2))
                    xTriangle.Add(New XElement("N3", pnct.N3))
                Case devDept.Eyeshot.Entities.Mesh.natureType.RichSmooth
                    Dim rst = CType(tr, devDept.Geometry.RichSmoothTriangle)
                    xTriangle.Add(New XElement("T1", rst.T1))
                    xTriangle.Add(New XElement("T2", rst.T2))
                    xTriangle.Add(New XElement("T3", rst.T3))
                    xTriangle.Add(New XElement("N1", rst.N1))
                    xTriangle.Add(New XElement("N2", rst.N2))
                    xTriangle.Add(New XElement("N3", rst.N3))
            End Select

            xTriangles.Add(xTriangle)
        Next

        Return xTriangles
        Exit Function

err_:
        ShowErrorMessage(Err.Description, "Function CreateXElementForTriangles", "XmlWriter.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' Writes SolidType from BRepMode, then an optional Mapping block, then one SolidPortion per
    ''' portion, then the common fields. Within each portion, the child order is EdgeDatas, Faces,
    ''' Cycles, Vertices and finally Id.
    ''' </summary>
    Private Function CreateXElementForSolid(ByVal entity As devDept.Eyeshot.Entities.Entity) As XElement

        On Error GoTo err_

        Dim solid = TryCast(entity, devDept.Eyeshot.Entities.Solid)
        Dim xSolid = New XElement("Solid", New XElement("SolidType", CInt(solid.BRepMode)))

        ' mapping
        If solid.TextureMapping Is Nothing = False Then
            Dim xMapping = New XElement("Mapping")
            Dim xMappingMode = New XElement("MappingMode", CInt(solid.TextureMapping.MappingMode))
            xMapping.Add(xMappingMode)

            Dim xScaleX = New XElement("ScaleX", solid.TextureMapping.ScaleX)
            xMapping.Add(xScaleX)

            Dim xScaleY = New XElement("ScaleY", solid.TextureMapping.ScaleY)
            xMapping.Add(xScaleY)

            xMapping.Add(CreateXElementForPoint3D(solid.TextureMapping.Max, "Max"))
            xMapping.Add(CreateXElementForPoint3D(solid.TextureMapping.Min, "Min"))
            xSolid.Add(xMapping)
        End If

        ' portions
        Dim xSolidPortions = New XElement("SolidPortions", New XAttribute("count", solid.Portions.Count))
        ' The count attribute equals Portions.Count. With zero portions the loop does not run, and
        ' an empty SolidPortions element is still written.
        For j As Integer = 0 To solid.Portions.Count - 1
            Dim solidPortion = solid.Portions(j)

            Dim xSolidPortion = New XElement("SolidPortion")
            xSolidPortion.Add(CreateXElementForEdgeData(solidPortion.EdgeDatas))
            xSolidPortion.Add(CreateXElementForFaces(solidPortion.Faces))
            xSolidPortion.Add(CreateXElementForCycles(solidPortion.Cycles))
            xSolidPortion.Add(CreateXElementForVertices(solidPortion.Vertices))

            Dim xId = New XElement("Id", solidPortion.Id)
            xSolidPortion.Add(xId)

            xSolidPortions.Add(xSolidPortion)
        Next
        xSolid.Add(xSolidPortions)

        AddCommonData(solid, xSolid)

        Return xSolid
        Exit Function

err_:
        ShowErrorMessage(Err.Description, "Function CreateXElementForSolid", "XmlWriter.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' Each cycle is stored as its FirstEdge and NextContour values, in array order, under a count
    ''' attribute equal to the array length.
    ''' </summary>
    Private Function CreateXElementForCycles(ByVal cycles() As devDept.Eyeshot.Entities.Solid.Cycle) As XElement

        On Error GoTo err_

        Dim xCycles = New XElement("Cycles", New XAttribute("count", cycles.Length))

        For Each c As devDept.Eyeshot.Entities.Solid.Cycle In cycles
            Dim xCycle = New XElement("Cycle", _
                                      New XElement("FirstEdge", c.FirstEdge), _
                                      New XElement("NextContour", c.NextContour))
            xCycles.Add(xCycle)
        Next

        Return xCycles
        Exit Function

err_:
        ShowErrorMessage(Err.Description, "Function CreateXElementForCycles", "XmlWriter.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' FirstContour is written under the name FaceContour, so a reader has to look for that name
    ''' rather than the property name.
    ''' </summary>
    Private Function CreateXElementForFaces(ByVal faces() As devDept.Eyeshot.Entities.Solid.Face) As XElement

        On Error GoTo err_

        Dim xFaces = New XElement("Faces", New XAttribute("count", faces.Length))

        For Each f As devDept.Eyeshot.Entities.Solid.Face In faces
            Dim xFace = New XElement("Face", _
                                      New XElement("FaceLabel", f.FaceLabel), _
                                      New XElement("FaceContour", f.FirstContour))
            xFaces.Add(xFace)
        Next

        Return xFaces
        Exit Function

err_:
        ShowErrorMessage(Err.Description, "Function CreateXElementForFaces", "XmlWriter.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' Each edge record is written as eight children in a fixed order, from Type through Angle, one
    ''' EdgeData per array item.
    ''' </summary>
    Private Function CreateXElementForEdgeData(ByVal edgeData() As devDept.Eyeshot.Entities.Solid.EdgeData) As XElement

        On Error GoTo err_

        Dim xEdgeDatas = New XElement("EdgeDatas", New XAttribute("count", edgeData.Length))

        For Each ed As devDept.Eyeshot.Entities.Solid.EdgeData In edgeData
            Dim xEdgeData = New XElement("EdgeData", _
                                         New XElement("Type", ed.Type), _
                                         New XElement("BeginVertex", ed.BeginVertex), _
                                         New XElement("EndVertex", ed.EndVertex), _
                                         New XElement("PreviousEdge", ed.PreviousEdge), _
                                         New XElement("NextEdge", ed.NextEdge), _
                                         New XElement("PreviousFace", ed.PreviousFace), _
                                         New XElement("NextFace", ed.NextFace), _
                                         New XElement("Angle", ed.Angle))

            xEdgeDatas.Add(xEdgeData)
        Next

        Return xEdgeDatas
        Exit Function

err_:
        ShowErrorMessage(Err.Description, "Function CreateXElementForEdgeData", "XmlWriter.vb")
        Resume Next

    End Function

End Class
