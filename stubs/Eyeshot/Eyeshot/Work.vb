' Stand-in for devDept.Eyeshot, written from the program's callers (EdgeGrinding): work units run by the viewport, and hidden-line views.

Imports devDept.Eyeshot.Entities

Namespace devDept.Eyeshot

    ''' <summary>A piece of work the viewport runs (file readers and writers, regeneration, hidden-line views).
    ''' The stand-in runs it at once on the calling thread.</summary>
    Public Class WorkUnit

        ''' <summary>Does the work. The program also calls it directly on readers and writers.</summary>
        Public Overridable Sub DoWork()
        End Sub

        ''' <summary>Called on the viewport once the work is done.</summary>
        Protected Friend Overridable Sub WorkCompleted(ByVal viewportLayout As ViewportLayout)
        End Sub

    End Class

    Public Class WorkCompletedEventArgs
        Inherits EventArgs

        Private ReadOnly m_WorkUnit As WorkUnit

        Public Sub New(ByVal workUnit As WorkUnit)
            m_WorkUnit = workUnit
        End Sub

        Public ReadOnly Property WorkUnit As WorkUnit
            Get
                Return m_WorkUnit
            End Get
        End Property
    End Class

    ''' <summary>What a hidden-line view is computed from.</summary>
    Public Class HiddenLinesViewSettings
        Private ReadOnly m_Viewport As Viewport
        Private ReadOnly m_ViewportLayout As ViewportLayout

        Public Sub New(ByVal viewportLayout As ViewportLayout)
            m_ViewportLayout = viewportLayout
            If viewportLayout IsNot Nothing AndAlso viewportLayout.Viewports.Count > 0 Then m_Viewport = viewportLayout.Viewports(0)
        End Sub

        Public Sub New(ByVal viewport As Viewport, ByVal viewportLayout As ViewportLayout, ByVal tolerance As Double, ByVal flat As Boolean,
                       ByVal silhouettesPen As Pen, ByVal edgesPen As Pen, ByVal wiresPen As Pen, ByVal hideSmooth As Boolean)
            m_Viewport = viewport
            m_ViewportLayout = viewportLayout
            Me.Tolerance = tolerance
            Me.Flat = flat
            Me.SilhouettesPen = silhouettesPen
            Me.EdgesPen = edgesPen
            Me.WiresPen = wiresPen
            Me.HideSmooth = hideSmooth
        End Sub

        Friend ReadOnly Property Viewport As Viewport
            Get
                Return m_Viewport
            End Get
        End Property

        Friend ReadOnly Property ViewportLayout As ViewportLayout
            Get
                Return m_ViewportLayout
            End Get
        End Property

        Friend Property Tolerance As Double = 0.1
        Friend Property Flat As Boolean
        Friend Property SilhouettesPen As Pen
        Friend Property EdgesPen As Pen
        Friend Property WiresPen As Pen
        Friend Property HideSmooth As Boolean
        Public Property KeepEntityColor As Boolean
        Public Property KeepEntityLineWeight As Boolean
    End Class

    ''' <summary>A hidden-line view of a viewport. Removing hidden lines needs a renderer, so the stand-in computes
    ''' nothing and its result is empty.</summary>
    Public Class HiddenLinesView
        Inherits WorkUnit

        Private ReadOnly m_Settings As HiddenLinesViewSettings

        Public Sub New(ByVal settings As HiddenLinesViewSettings)
            m_Settings = settings
        End Sub

        Protected Friend ReadOnly Property Settings As HiddenLinesViewSettings
            Get
                Return m_Settings
            End Get
        End Property
    End Class

End Namespace
