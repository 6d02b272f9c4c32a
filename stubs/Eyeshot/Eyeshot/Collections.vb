' Stand-in for devDept.Eyeshot, written from the program's callers (EdgeGrinding): the entity, layer, block and material collections.

Imports devDept.Eyeshot.Entities
Imports devDept.Graphics

Namespace devDept.Eyeshot

    ''' <summary>A list of scene items (the program casts Entities to this type).</summary>
    Public Class EyeshotCollection(Of T)
        Inherits List(Of T)

        Public Sub New()
            MyBase.New()
        End Sub
    End Class

    ''' <summary>A list of scene items that own resources (the program casts Entities to this type).</summary>
    Public Class EyeshotDisposableCollection(Of T)
        Inherits EyeshotCollection(Of T)

        Public Sub New()
            MyBase.New()
        End Sub
    End Class

    ''' <summary>The entities of a viewport, with the selection and clipboard operations the program uses.</summary>
    Public Class EntityList
        Inherits EyeshotDisposableCollection(Of Entity)

        ' Entities copied or cut, shared by every list (the control's own clipboard).
        Private Shared ReadOnly s_Clipboard As New List(Of Entity)

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>Adds the entity on the given layer.</summary>
        Public Overloads Sub Add(ByVal entity As Entity, ByVal layerName As String)
            entity.LayerName = layerName
            MyBase.Add(entity)
        End Sub

        ''' <summary>Adds the entity with its own colour.</summary>
        Public Overloads Sub Add(ByVal entity As Entity, ByVal color As Color)
            entity.Color = color
            entity.ColorMethod = colorMethodType.byEntity
            MyBase.Add(entity)
        End Sub

        ''' <summary>Adds the entity on the given layer with its own colour.</summary>
        Public Overloads Sub Add(ByVal entity As Entity, ByVal layerName As String, ByVal color As Color)
            entity.LayerName = layerName
            entity.Color = color
            entity.ColorMethod = colorMethodType.byEntity
            MyBase.Add(entity)
        End Sub

        ''' <summary>Adds the entities on the given layer.</summary>
        Public Overloads Sub AddRange(ByVal entities As IEnumerable(Of Entity), ByVal layerName As String)
            If entities Is Nothing Then Return
            For Each ent As Entity In entities
                If ent IsNot Nothing Then Add(ent, layerName)
            Next
        End Sub

        ''' <summary>Adds the entities on the given layer with their own colour.</summary>
        Public Overloads Sub AddRange(ByVal entities As IEnumerable(Of Entity), ByVal layerName As String, ByVal color As Color)
            If entities Is Nothing Then Return
            For Each ent As Entity In entities
                If ent IsNot Nothing Then Add(ent, layerName, color)
            Next
        End Sub

        ''' <summary>Unselects every entity.</summary>
        Public Sub ClearSelection()
            For Each ent As Entity In Me
                If ent IsNot Nothing Then ent.Selected = False
            Next
        End Sub

        ''' <summary>Selects the unselected selectable visible entities and unselects the selected ones.</summary>
        Public Sub InvertSelection()
            For Each ent As Entity In Me
                If ent IsNot Nothing AndAlso ent.Visible AndAlso ent.Selectable Then ent.Selected = Not ent.Selected
            Next
        End Sub

        ''' <summary>Removes every selected entity.</summary>
        Public Sub DeleteSelected()
            RemoveAll(Function(ent As Entity) ent IsNot Nothing AndAlso ent.Selected)
        End Sub

        ''' <summary>Copies the selected entities to the clipboard.</summary>
        Public Sub CopySelection()
            s_Clipboard.Clear()
            For Each ent As Entity In Me
                If ent IsNot Nothing AndAlso ent.Selected Then s_Clipboard.Add(CType(ent.Clone(), Entity))
            Next
        End Sub

        ''' <summary>Copies the selected entities to the clipboard and removes them.</summary>
        Public Sub CutSelection()
            CopySelection()
            DeleteSelected()
        End Sub

        ''' <summary>Adds copies of the clipboard entities, selected.</summary>
        Public Sub Paste()
            ClearSelection()
            For Each ent As Entity In s_Clipboard
                Dim copy As Entity = CType(ent.Clone(), Entity)
                copy.Selected = True
                MyBase.Add(copy)
            Next
        End Sub

        ''' <summary>Regenerates the entities. The stand-in's entities compute their drawing data when asked, so nothing is stored here.</summary>
        Public Sub Regen()
        End Sub

        Public Sub Regen(ByVal options As RegenOptions)
            Regen()
        End Sub

        ''' <summary>The scene extents are computed when asked (ZoomFit), so nothing is stored here.</summary>
        Public Sub UpdateBoundingBox()
        End Sub

        ''' <summary>The block reference being edited; the stand-in never edits inside a block.</summary>
        Public ReadOnly Property CurrentBlockReference As BlockReference
            Get
                Return Nothing
            End Get
        End Property
    End Class

    ''' <summary>A drawing layer.</summary>
    Public Class Layer
        Private m_Name As String
        Private m_Color As Color = Color.Black
        Private m_Visible As Boolean = True

        Friend Sub New(ByVal name As String)
            m_Name = name
        End Sub

        Friend Sub New(ByVal name As String, ByVal color As Color)
            m_Name = name
            m_Color = color
        End Sub

        Public Sub New(ByVal name As String, ByVal color As Color, ByVal visible As Boolean)
            m_Name = name
            m_Color = color
            m_Visible = visible
        End Sub

        Public Property Name As String
            Get
                Return m_Name
            End Get
            Set(ByVal value As String)
                m_Name = value
            End Set
        End Property

        Public Property Color As Color
            Get
                Return m_Color
            End Get
            Set(ByVal value As Color)
                m_Color = value
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return m_Visible
            End Get
            Set(ByVal value As Boolean)
                m_Visible = value
            End Set
        End Property
    End Class

    ''' <summary>The layers of a viewport, indexable by position or by name (names compare without case).</summary>
    Public Class LayerKeyedCollection
        Inherits List(Of Layer)

        Public Sub New()
            MyBase.New()
        End Sub

        Default Public Overloads ReadOnly Property Item(ByVal name As String) As Layer
            Get
                Dim i As Integer = IndexOfName(name)
                If i < 0 Then Return Nothing
                Return MyBase.Item(i)
            End Get
        End Property

        ''' <summary>Index of the layer with that name (any case), or -1.</summary>
        Friend Function IndexOfName(ByVal name As String) As Integer
            If name Is Nothing Then Return -1
            For i As Integer = 0 To Count - 1
                Dim l As Layer = MyBase.Item(i)
                If l IsNot Nothing AndAlso String.Equals(l.Name, name, StringComparison.OrdinalIgnoreCase) Then Return i
            Next
            Return -1
        End Function
    End Class

    ''' <summary>A named group of entities.</summary>
    Public Class Block
        Private m_Name As String
        Private ReadOnly m_Entities As New EntityList

        Friend Sub New(ByVal name As String)
            m_Name = name
        End Sub

        Friend Property Name As String
            Get
                Return m_Name
            End Get
            Set(ByVal value As String)
                m_Name = value
            End Set
        End Property

        Public ReadOnly Property Entities As EntityList
            Get
                Return m_Entities
            End Get
        End Property
    End Class

    ''' <summary>The blocks of a viewport, indexable by position or by name.</summary>
    Public Class BlockKeyedCollection
        Inherits List(Of Block)

        Public Sub New()
            MyBase.New()
        End Sub

        Default Public Overloads ReadOnly Property Item(ByVal name As String) As Block
            Get
                For Each b As Block In Me
                    If b IsNot Nothing AndAlso String.Equals(b.Name, name, StringComparison.OrdinalIgnoreCase) Then Return b
                Next
                Return Nothing
            End Get
        End Property
    End Class

    ''' <summary>The materials of a viewport, each stored under a name.</summary>
    Public Class MaterialKeyedCollection
        Inherits List(Of Material)

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>Adds the material under the given name.</summary>
        Public Overloads Sub Add(ByVal name As String, ByVal material As Material)
            If material Is Nothing Then Return
            material.Name = name
            MyBase.Add(material)
        End Sub
    End Class

End Namespace
