' Writes Eyeshot geometry to a binary MOD file through the Visual Basic FileOpen/FilePut API, with
' one file number held in iFr that every private writer appends to in strict sequence.
' SaveViewport and SaveEntity write the header: "MOD", a Long version, a Long material count with
' its material records, and a Long entity count. Each entity then goes to WriteEntity, which
' writes a Long type id and dispatches on the exact runtime type name to a WriteFor routine. Every
' routine ends its record with AddCommonData, so a reader must consume fields in exactly this
' order and width. Every method but the constructor traps errors with On Error, and all but
' GetLayerName resume at the statement after the fault, so a failing field is left out and writing
' carries on.
Imports System.IO
Imports System.Drawing.Imaging
Imports devDept.Eyeshot
Imports devDept.Eyeshot.Entities
Imports devDept.Geometry

Public Class MODWriter

    ''' <summary>
    ''' File number returned by FreeFile when a save opens the file. It stays 0 until then, and the
    ''' helpers that test it for 0 write nothing in that state.
    ''' </summary>
    Private iFr As Integer
    ''' <summary>
    ''' Written into the header, and read by AddCommonData to choose the layer field: an Integer
    ''' index when it is 1, a length-prefixed layer name otherwise.
    ''' </summary>
    Private lVersion As Long = 2
    ''' <summary>
    ''' Set only by the constructor; when it is Nothing both save methods take their Else branch and
    ''' open no file.
    ''' </summary>
    Private fileName As String
    ''' <summary>
    ''' Set only by the SaveViewport error handler, and nothing in this class clears it, so one
    ''' failure stays visible for the life of the instance.
    ''' </summary>
    Public SaveFailed As Boolean

    Public Sub New(ByVal fileName As String)
        Me.fileName = fileName
    End Sub

    ''' <summary>
    ''' Saves a single entity: the material count is 0, the entity count is 1, and unlike
    ''' SaveViewport no custom-data string follows the entity and no extra data segment is written.
    ''' </summary>
    Public Sub SaveEntity(ByVal Ent As Entity)

        On Error GoTo ErrorHandler

        If Not Me.fileName Is Nothing Then

            'To avoid any FileName issues, the file is erased
            DeleteFile(Me.fileName)

            ' The file number is kept in the field rather than a local because every WriteFor
            ' helper writes through it.
            iFr = FreeFile()
            FileOpen(iFr, Me.fileName, OpenMode.Binary)

            'File ID
            FilePut(iFr, "MOD")

            'Version
            FilePut(iFr, lVersion)

            'Materials count
            Dim lCount As Long = 0
            ' A zero material count keeps the header the same shape as SaveViewport's, with no
            ' material records after it.
            FilePut(iFr, lCount)

            'Entities count
            lCount = 0
            ' Counts the one entity written below.
            lCount += 1
            FilePut(iFr, lCount)

            ' Writes the Long type id followed by the type-specific record.
            WriteEntity(Ent)

            'Close the file
            FileClose(iFr)

        Else
            ' With On Error active, this Throw goes to ErrorHandler, which shows the message and
            ' resumes after it, so the caller receives no exception.
            Throw New ApplicationException("File not found: " & Me.fileName)
        End If

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub SaveEntity", "MODWriter.vb")
        ' Resume Next continues with the statement after the one that failed, so a fault in an
        ' early FilePut still lets the remaining fields and FileClose run.
        Resume Next
    End Sub

    ''' <summary>
    ''' Saves the whole viewport, or only its selected entities when bSelect is True. Each entity
    ''' record is followed by its custom-data string, and an extra data segment closes the file.
    ''' </summary>
    Public Sub SaveViewport(ByVal v As ViewportLayout, ByVal bSelect As Boolean)

        On Error GoTo ErrorHandler
        If Not Me.fileName Is Nothing Then

            Dim b3DLayerVisible As Boolean
            Dim b2DLayerVisible As Boolean

            ' Both layers' visibility is remembered here, forced on for the export, and restored
            ' after the file is closed.
            b3DLayerVisible = v.Layers(m_3DLayer).Visible
            b2DLayerVisible = v.Layers(m_2DLayer).Visible
            v.Layers(m_3DLayer).Visible = True
            v.Layers(m_2DLayer).Visible = True

            'To avoid any FileName issues, the file is erased
            DeleteFile(Me.fileName)

            iFr = FreeFile()
            FileOpen(iFr, Me.fileName, OpenMode.Binary)

            'File ID
            FilePut(iFr, "MOD")

            'Version
            FilePut(iFr, lVersion)

            Dim lCount As Long
            Dim sCustom As String
            'Materials count
            lCount = 0
            ' The materials are counted in a separate pass so that the count can precede the
            ' records written by the next loop.
            For Each oMat As devDept.Graphics.Material In v.Materials
                lCount += 1
            Next
            FilePut(iFr, lCount)

            'Materials data
            For Each oMat As devDept.Graphics.Material In v.Materials

                ' The material key is stored as the material's name in its record.
                WriteMaterial(oMat.GetKey(), oMat)

            Next

            'Entities count
            lCount = 0

            ' Uses the same bSelect test as the writing loop below, so the count equals the
            ' records written. For example, with 10 entities of which 3 are selected, bSelect True
            ' writes 3 and then three records.
            For Each oEnt As Entity In v.Entities
                If bSelect Then
                    If oEnt.Selected Then lCount += 1
                Else
                    lCount += 1
                End If
            Next
            FilePut(iFr, lCount)

            'Entities data
            For Each oEnt As Entity In v.Entities
                If bSelect Then
                    If oEnt.Selected Then
                        WriteEntity(oEnt)
                        ' Each selected entity's record is followed immediately by its custom-data
                        ' string, written with a Long length prefix.
                        sCustom = GetCustomData(oEnt)
                        PutString(sCustom)
                    End If

                Else
                    WriteEntity(oEnt)
                    sCustom = GetCustomData(oEnt)
                    PutString(sCustom)
                End If
            Next

            'Extra data segment
            SaveExtraData(iFr)

            'Close the file
            FileClose(iFr)

            v.Layers(m_3DLayer).Visible = b3DLayerVisible
            v.Layers(m_2DLayer).Visible = b2DLayerVisible

        Else
            Throw New ApplicationException("File not found: " & Me.fileName)
        End If

        Exit Sub

ErrorHandler:
        ' The flag is raised before the message is shown, so a caller checking it after the call
        ' sees the failure even though execution resumed.
        SaveFailed = True
        ShowErrorMessage(Err.Description, "Sub SaveViewport", "MODWriter.vb")
        Resume Next

    End Sub

    ''' <summary>
    ''' Returns the entity's custom text. It first tries to read EntityData as modFile.CustomData
    ''' and take its Data. If that conversion fails, the handler resumes at the next line, and the
    ''' empty-or-Nothing test falls back to EntityData itself as the string.
    ''' </summary>
    Private Function GetCustomData(ByVal ent As Entity) As String

        On Error GoTo errHand
        Dim sCustom As String
        Dim tCD As New modFile.CustomData

        tCD = ent.EntityData
        sCustom = ""
        sCustom = tCD.Data
        ' In Visual Basic a Nothing string compares equal to "", so both cases take the fallback.
        If sCustom = "" Or sCustom Is Nothing Then
            sCustom = ent.EntityData
        End If
        GetCustomData = sCustom
        Exit Function
errHand:

        Resume Next

    End Function

    ''' <summary>
    ''' Writes a Long id and then the record for the entity's type: 1 Point, 2 Line, 3 LinearPath, 4
    ''' Circle, 5 Arc, 6 LinearDim, 7 RadialDim, 8 DiametricDim, 9 Ellipse, 10 EllipticalArc, 11
    ''' Curve, 12 AngularDim, 13 surface as mesh, 14 Mesh, 15 Solid, 16 Text, and 0 for anything
    ''' else.
    ''' </summary>
    Private Sub WriteEntity(ByVal entity As Entity)

        On Error GoTo ErrorHandler

        Dim lId As Long = 0

        If iFr = 0 Then Exit Sub

        ' Matching the full type name is exact, so a subclass not listed falls to Case Else even
        ' if its base type is listed. This also guarantees that each TryCast in the WriteFor
        ' routines succeeds.
        Select Case entity.GetType.ToString

            Case "devDept.Eyeshot.Entities.Point"
                lId = 1
                FilePut(iFr, lId)
                WriteForPoint(entity)

            Case "devDept.Eyeshot.Entities.Line"
                lId = 2
                FilePut(iFr, lId)
                WriteForLine(entity)

            Case "devDept.Eyeshot.Entities.LinearPath"
                lId = 3
                FilePut(iFr, lId)
                WriteForLinearPath(entity)

            Case "devDept.Eyeshot.Entities.Circle"
                lId = 4
                FilePut(iFr, lId)
                WriteForCircle(entity)

            Case "devDept.Eyeshot.Entities.Arc"
                lId = 5
                FilePut(iFr, lId)
                WriteForArc(entity)

            Case "devDept.Eyeshot.Entities.LinearDim"
                lId = 6
                FilePut(iFr, lId)
                WriteForLinearDim(entity)

            Case "devDept.Eyeshot.Entities.RadialDim"
                lId = 7
                FilePut(iFr, lId)
                WriteForRadialDim(entity)

            Case "devDept.Eyeshot.Entities.DiametricDim"
                lId = 8
                FilePut(iFr, lId)
                WriteForDiametricDim(entity)

            Case "devDept.Eyeshot.Entities.Ellipse"
                lId = 9
                FilePut(iFr, lId)
                WriteForEllipse(entity)

            Case "devDept.Eyeshot.Entities.EllipticalArc"
                lId = 10
                FilePut(iFr, lId)
                WriteForEllipticalArc(entity)

            Case "devDept.Eyeshot.Entities.Curve"
                lId = 11
                FilePut(iFr, lId)
                WriteForCurve(entity)

            Case "devDept.Eyeshot.Entities.AngularDim"
                lId = 12
                FilePut(iFr, lId)
                WriteForAngularDim(entity)

            ' All five surface kinds share id 13 and are converted to a mesh before writing.
            Case "devDept.Eyeshot.Entities.Surface", _
                "devDept.Eyeshot.Entities.TabulatedSurface", "devDept.Eyeshot.Entities.ToroidalSurface", _
                "devDept.Eyeshot.Entities.PlanarSurface", "devDept.Eyeshot.Entities.CylindricalSurface"

                lId = 13
                FilePut(iFr, lId)
                WriteForMeshSurface(entity)

            Case "devDept.Eyeshot.Entities.Mesh"
                lId = 14
                FilePut(iFr, lId)
                WriteForMesh(entity)

            Case "devDept.Eyeshot.Entities.Solid"
                lId = 15
                FilePut(iFr, lId)
                WriteForSolid(entity)

            ' No id is written here; WriteForSolid3D writes its own, 14 or 0, depending on whether
            ' the conversion yields a mesh.
            Case "devDept.Eyeshot.Entities.Solid3D"
                WriteForSolid3D(entity)

            Case "devDept.Eyeshot.Entities.Text"
                lId = 16
                FilePut(iFr, lId)
                WriteForText(entity)

            ' An unknown type still writes id 0 with no body, so the entity count in the header
            ' still matches the number of records.
            Case Else
                lId = 0
                FilePut(iFr, lId)

        End Select

Done:
        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub WriteEntity", "MODWriter.vb")
        Resume Next

    End Sub

    ''' <summary>
    ''' Writes a Long character count and then the characters. Nothing and "" both write only a
    ''' count of 0. For example, "ABC" writes 3 and then the three characters.
    ''' </summary>
    Private Sub PutString(ByVal sString As String)

        On Error GoTo ErrorHandler

        Dim lLenString As Long

        If iFr = 0 Then Exit Sub

        If sString Is Nothing Then
            lLenString = 0
        Else
            lLenString = Len(sString)
        End If

        FilePut(iFr, lLenString)

        If lLenString > 0 Then FilePut(iFr, sString)

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub PutString", "MODWriter.vb")
        Resume Next

    End Sub

    ''' <summary>
    ''' Material record: name string, then the R, G, B, A channels of ambient, diffuse and specular
    ''' in that order, the minifying function as an Integer, the description string, shininess,
    ''' environment, and two length-prefixed PNG images.
    ''' </summary>
    Private Sub WriteMaterial(ByVal materialName As String, _
            ByVal material As devDept.Graphics.Material)

        On Error GoTo ErrorHandler

        If iFr = 0 Then Exit Sub

        'Material name
        PutString(materialName)

        'Colors 
        FilePut(iFr, material.Ambient.R)
        FilePut(iFr, material.Ambient.G)
        FilePut(iFr, material.Ambient.B)
        FilePut(iFr, material.Ambient.A)

        FilePut(iFr, material.Diffuse.R)
        FilePut(iFr, material.Diffuse.G)
        FilePut(iFr, material.Diffuse.B)
        FilePut(iFr, material.Diffuse.A)

        FilePut(iFr, material.Specular.R)
        FilePut(iFr, material.Specular.G)
        FilePut(iFr, material.Specular.B)
        FilePut(iFr, material.Specular.A)

        ' The enum is written as a 4-byte Integer via CInt.
        FilePut(iFr, CInt(material.MinifyingFunction))
        PutString(material.Description)
        FilePut(iFr, material.Shininess)
        FilePut(iFr, material.Environment)

        'Texture
        Dim oMS As MemoryStream = New MemoryStream

        If Not material.TextureImage Is Nothing Then

            ' The texture is encoded as PNG in memory so that its byte length is known before the
            ' bytes are written.
            material.TextureImage.Save(oMS, Imaging.ImageFormat.Png)
            FilePut(iFr, oMS.Length)
            ' Passing False for ArrayIsDynamic writes only the raw bytes with no array descriptor;
            ' the Long length written just before tells a reader how many bytes follow.
            FilePut(iFr, oMS.ToArray, , False)

        Else
            ' 0L keeps the absent-image length a Long, the same width as the MemoryStream length
            ' written in the other branch.
            FilePut(iFr, 0L)
        End If

        If Not material.EnvironmentMappingImage Is Nothing Then

            ' A fresh stream is needed because the first one already holds the texture bytes,
            ' which would otherwise be written in front of this image.
            oMS = New MemoryStream

            material.EnvironmentMappingImage.Save(oMS, Imaging.ImageFormat.Png)
            FilePut(iFr, oMS.Length)
            FilePut(iFr, oMS.ToArray, , False)

        Else
            FilePut(iFr, 0L)
        End If

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub WriteMaterial", "MODWriter.vb")
        Resume Next

    End Sub

    ''' <summary>
    ''' Returns the layer name in upper case, or "" when it is Nothing. If reading it raises an
    ''' error, the handler returns "DEFAULT" instead of resuming.
    ''' </summary>
    Private Function GetLayerName(ByVal ent As Entity) As String

        On Error GoTo ErrorHandler

        If Not ent.LayerName Is Nothing Then
            Return UCase(ent.LayerName)
        Else
            Return ""
        End If

        Exit Function
ErrorHandler:

        Return "DEFAULT"

    End Function

    ''' <summary>
    ''' Appends the fields shared by every record, after the type-specific geometry: colour method,
    ''' four colour channels, layer, material name, line weight as a Single, visibility, and line
    ''' type.
    ''' </summary>
    Private Sub AddCommonData(ByVal entity As Entity)

        On Error GoTo ErrorHandler

        Dim b As Boolean
        Dim color As Byte
        Dim lWeight As Single
        Dim intLayerIndex As Integer
        Dim sLayerName As String = ""

        If iFr = 0 Then Exit Sub

        'Color
        entity.ColorMethod = colorMethodType.byLayer
        ' ColorMethod has just been set to byLayer on the caller's own entity, so the byte written
        ' is always the byLayer value and the entity keeps that change after saving.
        color = CByte(entity.ColorMethod)
        FilePut(iFr, color)

        ' The channels are written one byte each in R, G, B, A order.
        color = entity.Color.R
        FilePut(iFr, color)

        color = entity.Color.G
        FilePut(iFr, color)

        color = entity.Color.B
        FilePut(iFr, color)

        color = entity.Color.A
        FilePut(iFr, color)


        ' Version 1 files carry an Integer layer index, always 0 here; any other version carries
        ' the upper-cased layer name from GetLayerName.
        If lVersion = 1 Then
            'Layer
            intLayerIndex = 0
            FilePut(iFr, intLayerIndex)
        Else
            sLayerName = GetLayerName(entity)
            PutString(sLayerName)
        End If
        'Material Index
        sLayerName = entity.MaterialName
        ' The material name reuses the same string variable and is written length-prefixed like
        ' the layer name.
        PutString(sLayerName)

        'LineWeight
        lWeight = entity.LineWeight
        FilePut(iFr, lWeight)

        'Visibility
        b = entity.Visible
        ' The written visibility flag is always True, whatever the entity's own Visible value was.
        b = True
        FilePut(iFr, b)

        'LineType
        If entity.LineTypeName <> "" Then

            ' An Integer 1 flag is followed by the name and scale; otherwise a lone Integer 0 is
            ' written. A Nothing LineTypeName compares equal to "" and takes the 0 branch.
            FilePut(iFr, 1)
            PutString(entity.LineTypeName.ToString)
            FilePut(iFr, entity.LineTypeScale)

        Else
            FilePut(iFr, 0)
        End If

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub AddCommonData", "MODWriter.vb")
        Resume Next

    End Sub

    ''' <summary>
    ''' Point record: three coordinates of the start point, then the common data.
    ''' </summary>
    Private Sub WriteForPoint(ByVal entity As Entity)

        On Error GoTo ErrorHandler

        Dim entityPoint As Point = TryCast(entity, Point)

        WriteForPoint3D(entityPoint.StartPoint)

        AddCommonData(entityPoint)

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub WriteForPoint", "MODWriter.vb")
        Resume Next

    End Sub

    ''' <summary>
    ''' LinearPath record: an Integer vertex count, three coordinates per vertex, then the common
    ''' data.
    ''' </summary>
    Private Sub WriteForLinearPath(ByVal entity As Entity)

        On Error GoTo ErrorHandler

        Dim entityLinearPath As LinearPath = TryCast(entity, LinearPath)

        WriteForVertices(CType(entityLinearPath, Entity).Vertices)

        AddCommonData(entityLinearPath)

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub WriteForLinearPath", "MODWriter.vb")
        Resume Next

    End Sub

    ''' <summary>
    ''' Line record: start point, then end point (six coordinates), then the common data.
    ''' </summary>
    Private Sub WriteForLine(ByVal entity As Entity)

        On Error GoTo ErrorHandler

        Dim entityLine As Line = TryCast(entity, Line)

        WriteForPoint3D(entityLine.StartPoint)
        WriteForPoint3D(entityLine.EndPoint)

        AddCommonData(entityLine)

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub WriteForLine", "MODWriter.vb")
        Resume Next

    End Sub

    ''' <summary>
    ''' Planar surface layout: vertices, then triangles, then the common data. The mesh nature
    ''' passed in does not change what WriteForTriangles writes.
    ''' </summary>
    Private Sub WriteForPlanarSurface(ByVal entity As Entity)

        On Error GoTo ErrorHandler

        Dim entitySurface As PlanarSurface = TryCast(entity, PlanarSurface)

        WriteForVertices(CType(entitySurface, Entity).Vertices)


        WriteForTriangles(CType(entitySurface, Surface).Triangles, Mesh.natureType.RichPlain)

        AddCommonData(entitySurface)

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub WriteForPlanarSurface", "MODWriter.vb")
        Resume Next

    End Sub

    ''' <summary>
    ''' Angular dimension order: insertion point, plane, the two extension-line points,
    ''' dimension-line position, text height, then the common data. Other dimension types use
    ''' different orders, so a reader must branch on the id.
    ''' </summary>
    Private Sub WriteForAngularDim(ByVal entity As Entity)

        On Error GoTo ErrorHandler

        Dim entityDim As AngularDim = TryCast(entity, AngularDim)

        WriteForPoint3D((CType(entityDim, Devdept.Eyeshot.Entities.Dimension)).InsertionPoint)

        WriteForPlane((CType(entityDim, PlanarEntity)).Plane)

        WriteForPoint3D(entityDim.ExtLine1)
        WriteForPoint3D(entityDim.ExtLine2)

        WriteForPoint3D((CType(entityDim, DevDept.Eyeshot.Entities.Dimension)).DimLinePosition)

        FilePut(iFr, (CType(entityDim, Text)).Height)

        AddCommonData(entityDim)

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub WriteForAngularDim", "MODWriter.vb")
        Resume Next

    End Sub

    ''' <summary>
    ''' Circle record: domain (2 values), centre (3), plane (9), and radius (1), which is 15 values
    ''' before the common data.
    ''' </summary>
    Private Sub WriteForCircle(ByVal entity As Entity)

        On Error GoTo ErrorHandler

        Dim entityCircle As Circle = TryCast(entity, Circle)

        WriteForInterval(entityCircle.Domain)
        WriteForPoint3D(entityCircle.Center)
        WriteForPlane((CType(entityCircle, PlanarEntity)).Plane)
        FilePut(iFr, entityCircle.Radius)

        AddCommonData(entityCircle)

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub WriteForCircle", "MODWriter.vb")
        Resume Next

    End Sub

    ''' <summary>
    ''' Ellipse record: same as the circle, but with two radii in X, Y order, which gives 16 values
    ''' before the common data.
    ''' </summary>
    Private Sub WriteForEllipse(ByVal entity As Entity)

        On Error GoTo ErrorHandler

        Dim entityEllipse As Ellipse = TryCast(entity, Ellipse)

        WriteForInterval(entityEllipse.Domain)
        WriteForPoint3D(entityEllipse.Center)
        WriteForPlane((CType(entityEllipse, PlanarEntity)).Plane)
        FilePut(iFr, entityEllipse.RadiusX)
        FilePut(iFr, entityEllipse.RadiusY)

        AddCommonData(entityEllipse)

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub WriteForEllipse", "MODWriter.vb")
        Resume Next

    End Sub

    ''' <summary>
    ''' Elliptical arc record: the 16-value ellipse layout followed by the start and end points, 22
    ''' values in all before the common data.
    ''' </summary>
    Private Sub WriteForEllipticalArc(ByVal entity As Entity)

        On Error GoTo ErrorHandler

        Dim entityEllipticalArc As EllipticalArc = TryCast(entity, EllipticalArc)

        WriteForInterval(entityEllipticalArc.Domain)
        WriteForPoint3D(CType(entityEllipticalArc, Ellipse).Center)
        WriteForPlane((CType(entityEllipticalArc, PlanarEntity)).Plane)
        FilePut(iFr, CType(entityEllipticalArc, Ellipse).RadiusX)
        FilePut(iFr, CType(entityEllipticalArc, Ellipse).RadiusY)
        WriteForPoint3D(entityEllipticalArc.StartPoint)
        WriteForPoint3D(entityEllipticalArc.EndPoint)

        AddCommonData(entityEllipticalArc)

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub WriteForEllipticalArc", "MODWriter.vb")
        Resume Next

    End Sub

    ''' <summary>
    ''' Arc record: the 15-value circle layout followed by the start and end points, 21 values in
    ''' all before the common data.
    ''' </summary>
    Private Sub WriteForArc(ByVal entity As Entity)

        On Error GoTo ErrorHandler

        Dim entityArc As Arc = TryCast(entity, Arc)

        WriteForInterval(entityArc.Domain)
        WriteForPoint3D(CType(entityArc, Circle).Center)
        WriteForPlane((CType(entityArc, PlanarEntity)).Plane)
        FilePut(iFr, CType(entityArc, Circle).Radius)
        WriteForPoint3D(entityArc.StartPoint)
        WriteForPoint3D(entityArc.EndPoint)

        AddCommonData(entityArc)

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub WriteForArc", "MODWriter.vb")
        Resume Next

    End Sub

    Private Sub WriteForCurve(ByVal entity As Entity)

        On Error GoTo ErrorHandler

        Dim entityCurve As Curve = TryCast(entity, Curve)

        ' The control points are written first, then the knots, then the degree, so a reader knows
        ' both array lengths before it reads the degree.
        WriteForCtrlPoints(entityCurve.ControlPoints)
        WriteForKnotVector(entityCurve.KnotVector)
        FilePut(iFr, entityCurve.Degree)

        AddCommonData(entityCurve)

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub WriteForCurve", "MODWriter.vb")
        Resume Next

    End Sub

    ''' <summary>
    ''' Writes an Integer knot count and then each knot. For example, 7 knots write 7 and then
    ''' entries 0 through 6; the loop runs from 1 and indexes with nk - 1.
    ''' </summary>
    Private Sub WriteForKnotVector(ByVal KnotVector() As Double)

        On Error GoTo ErrorHandler

        Dim nk As Integer = 0

        FilePut(iFr, KnotVector.Length)
        For nk = 1 To KnotVector.Length
            FilePut(iFr, KnotVector(nk - 1))
        Next nk

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub WriteForKnotVector", "MODWriter.vb")
        Resume Next

    End Sub

    ''' <summary>
    ''' Diametric dimension order: plane, insertion point, radius read through RadialDim,
    ''' dimension-line position, and text height, then the common data taken from the original
    ''' entity.
    ''' </summary>
    Private Sub WriteForDiametricDim(ByVal entity As Entity)

        On Error GoTo ErrorHandler

        Dim entityDim As DiametricDim = TryCast(entity, DiametricDim)

        WriteForPlane((CType(entityDim, PlanarEntity)).Plane)
        WriteForPoint3D((CType(entityDim, Devdept.Eyeshot.Entities.Dimension)).InsertionPoint)
        FilePut(iFr, (CType(entityDim, RadialDim)).Radius)
        WriteForPoint3D((CType(entityDim, DevDept.Eyeshot.Entities.Dimension)).DimLinePosition)
        FilePut(iFr, (CType(entityDim, Text)).Height)

        AddCommonData(entity)

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub WriteForDiametricDim", "MODWriter.vb")
        Resume Next

    End Sub

    ''' <summary>
    ''' Same layout as the diametric record. Only the id written by WriteEntity tells them apart.
    ''' </summary>
    Private Sub WriteForRadialDim(ByVal entity As Entity)

        On Error GoTo ErrorHandler

        Dim entityDim As RadialDim = TryCast(entity, RadialDim)

        WriteForPlane((CType(entityDim, PlanarEntity)).Plane)
        WriteForPoint3D((CType(entityDim, Devdept.Eyeshot.Entities.Dimension)).InsertionPoint)
        FilePut(iFr, entityDim.Radius)
        WriteForPoint3D((CType(entityDim, DevDept.Eyeshot.Entities.Dimension)).DimLinePosition)
        FilePut(iFr, (CType(entityDim, Text)).Height)

        AddCommonData(entity)

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub WriteForRadialDim", "MODWriter.vb")
        Resume Next

    End Sub

    ''' <summary>
    ''' Linear dimension order: plane, the two extension-line points, dimension-line position, text
    ''' height, suffix, prefix, precision, linear scale, then the common data. Unlike the other
    ''' dimension types, no insertion point is written.
    ''' </summary>
    Private Sub WriteForLinearDim(ByVal entity As Entity)

        On Error GoTo ErrorHandler

        If iFr = 0 Then Exit Sub

        Dim entityDim As LinearDim = TryCast(entity, LinearDim)

        WriteForPlane((CType(entityDim, PlanarEntity)).Plane)

        WriteForPoint3D(entityDim.ExtLine1)
        WriteForPoint3D(entityDim.ExtLine2)


        WriteForPoint3D((CType(entityDim, Devdept.Eyeshot.Entities.Dimension)).DimLinePosition)
        FilePut(iFr, (CType(entityDim, Text)).Height)

        PutString((CType(entityDim, Devdept.Eyeshot.Entities.Dimension)).TextSuffix)
        PutString((CType(entityDim, Devdept.Eyeshot.Entities.Dimension)).TextPrefix)
        FilePut(iFr, (CType(entityDim, Devdept.Eyeshot.Entities.Dimension)).Precision)
        FilePut(iFr, (CType(entityDim, Devdept.Eyeshot.Entities.Dimension)).LinearScale)

        AddCommonData(entity)

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub WriteForLinearDim", "MODWriter.vb")
        Resume Next

    End Sub

    ''' <summary>
    ''' A plane is stored as origin, X axis and Y axis, which is nine values; no normal is written.
    ''' </summary>
    Private Sub WriteForPlane(ByVal plane As Plane)

        On Error GoTo ErrorHandler

        WriteForPoint3D(plane.Origin)
        WriteForPoint3D(plane.AxisX)
        WriteForPoint3D(plane.AxisY)

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub WriteForPlane", "MODWriter.vb")
        Resume Next

    End Sub

    ''' <summary>
    ''' Stores an interval as its start and end parameters.
    ''' </summary>
    Private Sub WriteForInterval(ByVal i As Interval)

        On Error GoTo ErrorHandler

        FilePut(iFr, i.t0)
        FilePut(iFr, i.t1)

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub WriteForInterval", "MODWriter.vb")
        Resume Next

    End Sub

    ''' <summary>
    ''' Every point in the file is stored as X, Y, Z in that order.
    ''' </summary>
    Private Sub WriteForPoint3D(ByVal p As Point3D)

        On Error GoTo ErrorHandler

        FilePut(iFr, p.X)
        FilePut(iFr, p.Y)
        FilePut(iFr, p.Z)

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub WriteForPoint3D", "MODWriter.vb")
        Resume Next

    End Sub

    ''' <summary>
    ''' Control points carry a fourth value, W, after X, Y and Z.
    ''' </summary>
    Private Sub WriteForPoint4D(ByVal p As Point4D)

        On Error GoTo ErrorHandler

        FilePut(iFr, p.X)
        FilePut(iFr, p.Y)
        FilePut(iFr, p.Z)
        FilePut(iFr, p.W)

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub WriteForPoint4D", "MODWriter.vb")
        Resume Next

    End Sub

    ''' <summary>
    ''' Texture coordinates carry only X and Y.
    ''' </summary>
    Private Sub WriteForPointF(ByVal p As PointF)

        On Error GoTo ErrorHandler

        FilePut(iFr, p.X)
        FilePut(iFr, p.Y)

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub WriteForPointF", "MODWriter.vb")
        Resume Next

    End Sub

    ''' <summary>
    ''' Writes an Integer vertex count and then the coordinates of each vertex.
    ''' </summary>
    Private Sub WriteForVertices(ByVal vertices() As Point3D)

        On Error GoTo ErrorHandler

        ' A Nothing array writes the same Integer 0 as an empty one, so a reader sees both as an
        ' empty vertex list.
        If vertices Is Nothing Then
            FilePut(iFr, 0)
            Exit Sub
        End If

        'Vertex count
        FilePut(iFr, vertices.Length)

        'Vertex data (Point3D structure)
        For Each vertex As Point3D In vertices
            WriteForPoint3D(vertex)
        Next

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub WriteForVertices", "MODWriter.vb")
        Resume Next

    End Sub

    ''' <summary>
    ''' Unlike the two-dimensional version, the leading Integer here is the element count, not an
    ''' upper bound.
    ''' </summary>
    Private Sub WriteForCtrlPoints(ByVal CtrlPoints() As Point4D)

        On Error GoTo ErrorHandler

        'Pontos por coluna
        FilePut(iFr, CtrlPoints.Length)

        'Point4D structure
        For Each oPoint4D As Point4D In CtrlPoints
            WriteForPoint4D(oPoint4D)
        Next

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub WriteForCtrlPoints", "MODWriter.vb")
        Resume Next

    End Sub

    ''' <summary>
    ''' Writes the upper bounds of both dimensions, not the counts, then the points row by row with
    ''' v varying fastest. For example, a 4 by 3 grid writes 3 and 2, then 12 points.
    ''' </summary>
    Private Sub WriteForCtrlPoints2(ByVal CtrlPoints(,) As Point4D)

        On Error GoTo ErrorHandler

        Dim u As Integer
        Dim v As Integer
        Dim nu As Integer
        Dim nv As Integer

        nu = UBound(CtrlPoints, 1)
        nv = UBound(CtrlPoints, 2)

        'Number of points in each rod

        'Pontos por coluna
        FilePut(iFr, nu)

        'Pontos por linha
        FilePut(iFr, nv)

        'Point4D structure
        For u = 0 To nu
            For v = 0 To nv
                WriteForPoint4D(CtrlPoints(u, v))
            Next v
        Next u

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub WriteForCtrlPoints2", "MODWriter.vb")
        Resume Next

    End Sub

    ''' <summary>
    ''' Surface record: U degree and knots, V degree and knots, the control-point grid, vertices,
    ''' then the common data.
    ''' </summary>
    Private Sub WriteForSurface(ByVal entity As Entity)

        On Error GoTo ErrorHandler

        Dim entitySurface As Surface = TryCast(entity, Surface)


        'Degrees and knot vectors

        'Degree in the U direction
        FilePut(iFr, entitySurface.DegreeU)

        WriteForKnotVector(entitySurface.KnotVectorU)

        'Degree in the V direction
        FilePut(iFr, entitySurface.DegreeV)

        WriteForKnotVector(entitySurface.KnotVectorV)

        WriteForCtrlPoints2(entitySurface.ControlPoints)

        WriteForVertices(CType(entitySurface, Entity).Vertices)

        'Visibility and layer

        AddCommonData(entitySurface)

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub WriteForSurface", "MODWriter.vb")
        Resume Next

    End Sub

    ''' <summary>
    ''' Text record: plane, text string, insertion point, height, alignment as one byte, the
    ''' backward flag, vertices, then the common data.
    ''' </summary>
    Private Sub WriteForText(ByVal entity As Entity)

        On Error GoTo ErrorHandler

        If iFr = 0 Then Exit Sub

        Dim entityText As Text = TryCast(entity, Text)

        Dim insertPoint As Point3D = entityText.InsertionPoint
        Dim textString As String = entityText.TextString
        Dim height As Double = entityText.Height
        Dim plane As New Plane(New Vector3D(0, 0, 1))
        Dim alignment As Byte = CByte(entityText.Alignment)
        Dim backward As Boolean = entityText.Backward

        ' The plane built in the declaration above is replaced here by the entity's own plane,
        ' which is the one written.
        plane = CType(entityText, PlanarEntity).Plane

        WriteForPlane(plane)
        PutString(textString)
        WriteForPoint3D(insertPoint)
        FilePut(iFr, height)
        FilePut(iFr, alignment)
        FilePut(iFr, backward)
        WriteForVertices(CType(entityText, Entity).Vertices)
        AddCommonData(entity)


        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub WriteForText", "MODWriter.vb")
        Resume Next

    End Sub

    ''' <summary>
    ''' Writes a surface as a mesh record with the same field order as WriteForMesh: nature, edge
    ''' style, vertices, triangles, texture coordinates, then the common data.
    ''' </summary>
    Private Sub WriteForMeshSurface(ByVal entity As Entity)

        On Error GoTo ErrorHandler

        Dim entitySurface As Surface = TryCast(entity, Surface)
        Dim entityMesh As Mesh = entitySurface.ConvertToMesh(1, 1, Mesh.natureType.Smooth, False)
        ' Copies the surface's colour onto the converted mesh so that the record keeps the
        ' surface's colour.
        entityMesh.Color = entity.Color


        'Mesh nature
        FilePut(iFr, CInt(entityMesh.MeshNature))

        'Edge style
        FilePut(iFr, CInt(entityMesh.EdgeStyle))

        WriteForVertices(entityMesh.Vertices)
        WriteForTriangles(entityMesh.Triangles, entityMesh.MeshNature)

        'Texture coordinates
        WriteForTextureCoords(entityMesh.TextureCoords)

        ' The common data is taken from the converted mesh, not from the original surface, so
        ' layer, material and line-type fields reflect the mesh.
        AddCommonData(entityMesh)

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub WriteForMeshSurface", "MODWriter.vb")
        Resume Next

    End Sub

    ''' <summary>
    ''' Mesh record: nature and edge style as Integers, vertices, triangles, texture coordinates,
    ''' then the common data.
    ''' </summary>
    Private Sub WriteForMesh(ByVal entity As Entity)

        On Error GoTo ErrorHandler

        Dim entityMesh As Mesh = TryCast(entity, Mesh)

        entityMesh.Color = entity.Color


        'Mesh nature
        FilePut(iFr, CInt(entityMesh.MeshNature))

        'Edge style
        FilePut(iFr, CInt(entityMesh.EdgeStyle))


        WriteForVertices(entityMesh.Vertices)

        WriteForTriangles(entityMesh.Triangles, entityMesh.MeshNature)

        'Texture coordinates
        WriteForTextureCoords(entityMesh.TextureCoords)

        AddCommonData(entityMesh)

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub WriteForMesh", "MODWriter.vb")
        Resume Next

    End Sub

    Private Sub WriteForTextureCoords(ByVal textureCoordinates() As PointF)

        On Error GoTo ErrorHandler

        ' A Nothing array writes a lone Integer 0, the same as an empty one.
        If textureCoordinates Is Nothing = False Then

            FilePut(iFr, textureCoordinates.Length)
            For Each texCoord As PointF In textureCoordinates
                WriteForPointF(texCoord)
            Next

        Else
            FilePut(iFr, 0)
        End If

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub WriteForTextureCoords", "MODWriter.vb")
        Resume Next

    End Sub
    ''' <summary>
    ''' Writes an Integer triangle count and then the three vertex indices of each triangle. For
    ''' example, 2 triangles write 2 and then six indices.
    ''' </summary>
    Private Sub WriteForTriangles(ByVal triangles() As IndexTriangle, _
            ByVal nature As Mesh.natureType)

        On Error GoTo ErrorHandler

        'Triangle count
        FilePut(iFr, triangles.Length)

        'Triangle data (IndexTriangle structure)
        For Each vertexIndex As IndexTriangle In triangles
            FilePut(iFr, vertexIndex.V1)
            FilePut(iFr, vertexIndex.V2)
            FilePut(iFr, vertexIndex.V3)
        Next

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub WriteForTriangles", "MODWriter.vb")
        Resume Next

    End Sub

    ''' <summary>
    ''' Solid record: an Integer 0 flag, an optional texture mapping block, an Integer portion
    ''' count, then edges, faces, cycles and vertices for each portion, and finally the common data.
    ''' Errors are resumed without showing a message.
    ''' </summary>
    Private Sub WriteForSolid(ByVal entity As Entity)

        On Error GoTo ErrorHandler

        Dim entitySolid As Solid = TryCast(entity, Solid)

        'Nurbs surface flag (DO NOT USE IT)
        FilePut(iFr, 0)

        'Texture mapping
        If Not entitySolid.TextureMapping Is Nothing Then

            ' Flag 1 is followed by the mapping mode as an Integer, the X and Y scales, and the
            ' Max and Min points; flag 0 stands alone.
            FilePut(iFr, 1)
            FilePut(iFr, CInt(entitySolid.TextureMapping.MappingMode))
            FilePut(iFr, entitySolid.TextureMapping.ScaleX)
            FilePut(iFr, entitySolid.TextureMapping.ScaleY)
            WriteForPoint3D(entitySolid.TextureMapping.Max)
            WriteForPoint3D(entitySolid.TextureMapping.Min)

        Else
            FilePut(iFr, 0)
        End If


        'Portions   
        FilePut(iFr, entitySolid.Portions.Count)

        Dim indexPortion As Integer

        ' Each portion's four arrays are written in a fixed order: edge data, faces, cycles,
        ' vertices. Each array carries its own count.
        For indexPortion = 0 To entitySolid.Portions.Count - 1

            With entitySolid.Portions(indexPortion)
                'Edge data
                WriteForEdgeData(.EdgeDatas)
                'Faces
                WriteForFaces(.Faces)
                'Cycles
                WriteForCycles(.Cycles)
                'Vertices
                WriteForVertices(.Vertices)
            End With

        Next

        'Visibility and layer
        AddCommonData(entitySolid)

        Exit Sub

ErrorHandler:
        Resume Next

    End Sub

    ''' <summary>
    ''' Stores the solid as a converted Mesh record with id 14. An empty id 0 record is written if
    ''' the conversion returns no mesh.
    ''' </summary>
    Private Sub WriteForSolid3D(ByVal entity As Entity)

        On Error GoTo ErrorHandler

        Dim lId As Long
        Dim entitySolid3D As Solid3D = TryCast(entity, Solid3D)

        ' If ConvertToMesh raises, the handler resumes at the next line with entityMesh still
        ' Nothing, so the id 0 branch also covers a failed conversion.
        Dim entityMesh As Mesh = entitySolid3D.ConvertToMesh(0.01, 1, Mesh.natureType.ColorSmooth, True)

        If Not entityMesh Is Nothing Then
            lId = 14
            FilePut(iFr, lId)
            entityMesh.ColorMethod = entity.ColorMethod
            entityMesh.Color = entity.Color
            WriteForMesh(entityMesh)
        Else
            lId = 0
            FilePut(iFr, lId)
        End If

        Exit Sub

ErrorHandler:
        Resume Next

    End Sub

    ''' <summary>
    ''' Writes an Integer cycle count and then the first edge and next contour of each cycle.
    ''' </summary>
    Private Sub WriteForCycles(ByVal cycles() As Solid.Cycle)

        On Error GoTo ErrorHandler

        FilePut(iFr, cycles.Length)

        Dim j As Integer

        For j = 0 To cycles.Length - 1

            FilePut(iFr, cycles(j).FirstEdge)
            FilePut(iFr, cycles(j).NextContour)

        Next j

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub WriteForCycles", "MODWriter.vb")
        Resume Next

    End Sub

    ''' <summary>
    ''' Writes an Integer face count and then the label and first contour of each face.
    ''' </summary>
    Private Sub WriteForFaces(ByVal faces() As Solid.Face)

        On Error GoTo ErrorHandler

        FilePut(iFr, faces.Length)

        Dim j As Integer

        For j = 0 To faces.Length - 1

            FilePut(iFr, faces(j).FaceLabel)
            FilePut(iFr, faces(j).FirstContour)

        Next j

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub WriteForFaces", "MODWriter.vb")
        Resume Next

    End Sub

    ''' <summary>
    ''' Writes an Integer edge count and then eight fields per edge: type, begin and end vertex,
    ''' previous and next edge, previous and next face, and angle.
    ''' </summary>
    Private Sub WriteForEdgeData(ByVal edgeData() As Solid.EdgeData)

        On Error GoTo ErrorHandler

        FilePut(iFr, edgeData.Length)

        Dim j As Integer

        For j = 0 To edgeData.Length - 1

            FilePut(iFr, edgeData(j).Type)
            FilePut(iFr, edgeData(j).BeginVertex)
            FilePut(iFr, edgeData(j).EndVertex)
            FilePut(iFr, edgeData(j).PreviousEdge)
            FilePut(iFr, edgeData(j).NextEdge)
            FilePut(iFr, edgeData(j).PreviousFace)
            FilePut(iFr, edgeData(j).NextFace)

            FilePut(iFr, edgeData(j).Angle)

        Next j

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub WriteForEdgeData", "MODWriter.vb")
        Resume Next

    End Sub

End Class
