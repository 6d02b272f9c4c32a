' Stand-in for devDept.Eyeshot, written from the program's callers (EdgeGrinding): the object manipulator of the viewport.

Imports devDept.Geometry
Imports devDept.Eyeshot.Entities

Namespace devDept.Eyeshot

    ''' <summary>Moves the selected entities by a transformation. The program sets the transformation itself
    ''' (from its text boxes); the stand-in draws the manipulator as plain axes and has no mouse handles,
    ''' so its mouse events are never raised.</summary>
    Public Class ObjectManipulator

        Public Enum actionType
            None = 0
            Translate
            TranslateOnAxis
            TranslateOnView
            Rotate
            Scale
            MoveAxis
            OM_TRANSLATION
        End Enum

        Public Class ObjectManipulatorEventArgs
            Inherits EventArgs

            Private ReadOnly m_ActionMode As ObjectManipulator.actionType
            Private ReadOnly m_Axis As Vector3D

            Public Sub New(ByVal actionMode As ObjectManipulator.actionType, ByVal axis As Vector3D)
                m_ActionMode = actionMode
                m_Axis = axis
            End Sub

            Public ReadOnly Property ActionMode As ObjectManipulator.actionType
                Get
                    Return m_ActionMode
                End Get
            End Property

            Public ReadOnly Property Axis As Vector3D
                Get
                    Return m_Axis
                End Get
            End Property
        End Class

        Public Event MouseOver(ByVal sender As Object, ByVal args As ObjectManipulatorEventArgs)
        Public Event MouseDown(ByVal sender As Object, ByVal args As ObjectManipulatorEventArgs)
        Public Event MouseUp(ByVal sender As Object, ByVal args As ObjectManipulatorEventArgs)
        Public Event MouseDrag(ByVal sender As Object, ByVal args As ObjectManipulatorEventArgs)

        Private ReadOnly m_Owner As ViewportLayout

        Friend Sub New(ByVal owner As ViewportLayout)
            m_Owner = owner
        End Sub

        ''' <summary>True between Enable and Apply/Cancel.</summary>
        Friend Property Visible As Boolean

        Public Property Position As Point3D = New Point3D(0, 0, 0)
        Public Property Transformation As Transformation
        Public Property InitialTransformation As Transformation
        Public Property Size As Integer = 10
        Public Property Lighting As Boolean
        Public Property StyleMode As originSymbolStyleType = originSymbolStyleType.CoordinateSystem

        ''' <summary>Shows the manipulator with the given transformation; with centerOnSelection it is placed at the
        ''' centre of the selected entities' extents, otherwise at the transformation's origin.</summary>
        Public Sub Enable(ByVal transformation As Transformation, ByVal centerOnSelection As Boolean)
            If transformation Is Nothing Then transformation = New Transformation()
            InitialTransformation = transformation.Clone()
            Me.Transformation = transformation.Clone()
            Visible = True
            If centerOnSelection AndAlso m_Owner IsNot Nothing Then
                Dim bMin As Point3D = Nothing, bMax As Point3D = Nothing
                If m_Owner.GetExtents(bMin, bMax, True) Then
                    Position = New Point3D((bMin.X + bMax.X) / 2, (bMin.Y + bMax.Y) / 2, (bMin.Z + bMax.Z) / 2)
                    Return
                End If
            End If
            Dim m As Double(,) = transformation.Matrix
            If m IsNot Nothing Then
                Position = New Point3D(m(0, 3), m(1, 3), m(2, 3))
            Else
                Position = New Point3D(0, 0, 0)
            End If
        End Sub

        ''' <summary>Moves the selected entities by the change from the initial to the current transformation, then hides the manipulator.</summary>
        Public Sub Apply()
            If m_Owner IsNot Nothing AndAlso Transformation IsNot Nothing Then
                Dim delta As Transformation = Transformation.Clone()
                If InitialTransformation IsNot Nothing Then
                    Dim inv As Transformation = InitialTransformation.Clone()
                    inv.Invert()
                    delta = delta * inv
                End If
                For Each ent As Entity In m_Owner.Entities
                    If ent IsNot Nothing AndAlso ent.Selected Then ent.TransformBy(delta)
                Next
            End If
            Cancel()
        End Sub

        ''' <summary>Hides the manipulator without moving anything.</summary>
        Public Sub Cancel()
            Visible = False
            If m_Owner IsNot Nothing Then m_Owner.Invalidate()
        End Sub

    End Class

End Namespace
