' Stand-in for devDept.Eyeshot, written from the program's callers: the base classes of the
' file readers and writers (namespace devDept.Eyeshot.Translators), their parameter objects, and
' the readers and writers of formats this stand-in does not read or write (STEP, IGES, STL, OBJ,
' 3DS, ASC, LAS, IFC and the native file format). Those do no work: a reader ends with no
' entities and a writer writes no file, and the program's own handling of an empty result follows.
' DXF is read and written for real by ReadAutodesk and WriteAutodesk.
Imports devDept.Eyeshot.Entities
Imports devDept.Serialization

Namespace devDept.Eyeshot.Translators

    Public Enum contentType
        GeometryAndTessellation = 3
    End Enum

    ''' <summary>
    ''' A file reader. It runs as a WorkUnit (ViewportLayout.StartWork) or directly through
    ''' its DoWork; AddToScene then puts what was read into a viewport.
    ''' </summary>
    Public Class ReadFileAsync
        Inherits WorkUnit

        Friend ReadOnly FileName As String
        Private _entities As Entity()
        Friend ReadLayers As New List(Of Layer)

        Friend Sub New(ByVal fileName As String)
            Me.FileName = fileName
        End Sub

        ''' <summary>The entities read; Nothing until something has been read.</summary>
        Public ReadOnly Property Entities As Entity()
            Get
                Return _entities
            End Get
        End Property

        Friend Sub SetEntities(ByVal entities As Entity())
            _entities = entities
        End Sub

        ''' <summary>Reads the file (the program calls it directly or through ViewportLayout.StartWork).</summary>
        Public Overrides Sub DoWork()
            ReadNow()
        End Sub

        ''' <summary>Reads the file. Readers of formats this stand-in does not read keep this no-op.</summary>
        Friend Overridable Sub ReadNow()
        End Sub

        ''' <summary>
        ''' Adds the layers and entities read to the viewport. Layers already there (same name,
        ''' case ignored) are kept as they are.
        ''' </summary>
        Public Sub AddToScene(ByVal viewportLayout As ViewportLayout, Optional ByVal regenOptions As RegenOptions = Nothing, Optional ByVal updateExtents As Boolean = True, Optional ByVal target As Object = Nothing)
            If viewportLayout Is Nothing Then Return
            For Each l As Layer In ReadLayers
                Dim found As Boolean = False
                For i As Integer = 0 To viewportLayout.Layers.Count - 1
                    If String.Equals(viewportLayout.Layers(i).Name, l.Name, StringComparison.OrdinalIgnoreCase) Then
                        found = True
                        Exit For
                    End If
                Next
                If Not found Then viewportLayout.Layers.Add(l)
            Next
            If _entities Is Nothing Then Return
            For Each ent As Entity In _entities
                viewportLayout.Entities.Add(ent)
            Next
        End Sub

    End Class

    ''' <summary>A file writer; runs as a WorkUnit (ViewportLayout.StartWork) or directly through its DoWork.</summary>
    Public Class WriteFileAsync
        Inherits WorkUnit

        Friend ReadOnly Params As WriteParams
        Friend ReadOnly FileName As String

        Friend Sub New(ByVal params As WriteParams, ByVal fileName As String)
            Me.Params = params
            Me.FileName = fileName
        End Sub

        ''' <summary>Writes the file (the program calls it directly or through ViewportLayout.StartWork).</summary>
        Public Overrides Sub DoWork()
            WriteNow()
        End Sub

        ''' <summary>Writes the file. Writers of formats this stand-in does not write keep this no-op.</summary>
        Friend Overridable Sub WriteNow()
        End Sub

    End Class

    ''' <summary>What to write: the entities of a viewport, or only its selected ones.</summary>
    Public Class WriteParams

        Friend ReadOnly Viewport As ViewportLayout
        Friend ReadOnly SelectedOnly As Boolean

        Public Sub New(ByVal viewportLayout As ViewportLayout, ByVal selectedOnly As Boolean)
            Me.Viewport = viewportLayout
            Me.SelectedOnly = selectedOnly
        End Sub

        ''' <summary>The entities to write, in drawing order.</summary>
        Friend Function GetEntities() As List(Of Entity)
            Dim list As New List(Of Entity)
            If Viewport Is Nothing OrElse Viewport.Entities Is Nothing Then Return list
            For Each ent As Entity In Viewport.Entities
                If ent Is Nothing Then Continue For
                If SelectedOnly AndAlso Not ent.Selected Then Continue For
                list.Add(ent)
            Next
            Return list
        End Function

    End Class

    Public Class WriteParamsWithTextStyles
        Inherits WriteParams

        Public Sub New(ByVal viewportLayout As ViewportLayout, ByVal selectedOnly As Boolean)
            MyBase.New(viewportLayout, selectedOnly)
        End Sub

    End Class

    Public Class WriteFileParams
        Inherits WriteParams

        Public Sub New(ByVal viewportLayout As ViewportLayout, ByVal content As contentType, ByVal serialization As serializationType)
            MyBase.New(viewportLayout, False)
        End Sub

    End Class

    ''' <summary>Reader of the native file format: reads nothing here.</summary>
    Public Class ReadFile
        Inherits ReadFileAsync

        Public Sub New(ByVal fileName As String, ByVal content As contentType)
            MyBase.New(fileName)
        End Sub

    End Class

    ''' <summary>Writer of the native file format: writes nothing here.</summary>
    Public Class WriteFile
        Inherits WriteFileAsync

        Public Sub New(ByVal params As WriteFileParams, ByVal fileName As String)
            MyBase.New(params, fileName)
        End Sub

    End Class

    ''' <summary>STEP reader: reads nothing here, so Entities stays Nothing and Log empty.</summary>
    Public Class ReadSTEP
        Inherits ReadFileAsync

        Private ReadOnly _log As New System.Text.StringBuilder()

        Public Sub New(ByVal fileName As String, Optional ByVal flag As Boolean = False)
            MyBase.New(fileName)
        End Sub

        Public ReadOnly Property Log As System.Text.StringBuilder
            Get
                Return _log
            End Get
        End Property

    End Class

    ''' <summary>IGES reader: reads nothing here.</summary>
    Public Class ReadIGES
        Inherits ReadFileAsync

        Public Sub New(ByVal fileName As String)
            MyBase.New(fileName)
        End Sub

    End Class

    ''' <summary>STL reader: reads nothing here.</summary>
    Public Class ReadSTL
        Inherits ReadFileAsync

        Public Sub New(ByVal fileName As String)
            MyBase.New(fileName)
        End Sub

    End Class

    ''' <summary>OBJ reader: reads nothing here.</summary>
    Public Class ReadOBJ
        Inherits ReadFileAsync

        Public Sub New(ByVal fileName As String)
            MyBase.New(fileName)
        End Sub

    End Class

    ''' <summary>3DS reader: reads nothing here.</summary>
    Public Class Read3DS
        Inherits ReadFileAsync

        Public Sub New(ByVal fileName As String)
            MyBase.New(fileName)
        End Sub

    End Class

    ''' <summary>ASC point cloud reader: reads nothing here.</summary>
    Public Class ReadASC
        Inherits ReadFileAsync

        Public Sub New(ByVal fileName As String)
            MyBase.New(fileName)
        End Sub

    End Class

    ''' <summary>LAS point cloud reader: reads nothing here.</summary>
    Public Class ReadLAS
        Inherits ReadFileAsync

        Public Sub New(ByVal fileName As String)
            MyBase.New(fileName)
        End Sub

    End Class

    ''' <summary>IFC reader: reads nothing here.</summary>
    Public Class ReadIFC
        Inherits ReadFileAsync

        Public Sub New(ByVal fileName As String)
            MyBase.New(fileName)
        End Sub

    End Class

    ''' <summary>STEP writer: writes nothing here.</summary>
    Public Class WriteSTEP
        Inherits WriteFileAsync

        Public Sub New(ByVal params As WriteParams, ByVal fileName As String)
            MyBase.New(params, fileName)
        End Sub

    End Class

    ''' <summary>IGES writer: writes nothing here.</summary>
    Public Class WriteIGES
        Inherits WriteFileAsync

        Public Sub New(ByVal params As WriteParams, ByVal fileName As String)
            MyBase.New(params, fileName)
        End Sub

    End Class

    ''' <summary>STL writer: writes nothing here.</summary>
    Public Class WriteSTL
        Inherits WriteFileAsync

        Public Sub New(ByVal params As WriteParams, ByVal fileName As String, ByVal flag As Boolean)
            MyBase.New(params, fileName)
        End Sub

    End Class

End Namespace
