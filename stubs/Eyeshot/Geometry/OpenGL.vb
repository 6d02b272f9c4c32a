' Stand-in for devDept.Eyeshot, written from the program's callers (OpenGL immediate-mode calls: constants and no-op calls, no renderer).

Namespace OpenGL

    Public Enum BeginMode
        GL_LINES = 1
    End Enum

    Public Enum Gl_
        GL_LINES = 1
    End Enum

    Public Enum glBEGINMODE
        LINES = 1
    End Enum

    Public Enum PrimitiveType
        Lines = 1
    End Enum

    Public Enum glCONSTANTS
        GL_DEPTH_TEST = &HB71
        GL_COLOR_LOGIC_OP = &HBF2
        GL_XOR = &H1506
    End Enum

    Public Enum glEnable
        ColorLogicOp = &HBF2
    End Enum

    ''' <summary>The gl calls the program makes while drawing overlays. Nothing is drawn by them.</summary>
    Public Class gl

        Public Const GL_LINES As Integer = 1
        Public Const LINES As Integer = 1
        Public Const GL_LINE_STRIP As Integer = 3
        Public Const LINE_STRIP As Integer = 3
        Public Const GL_DEPTH_TEST As Integer = &HB71

        Public Shared Sub Begin(mode As Integer)
        End Sub

        Public Shared Sub [End]()
        End Sub

        Public Shared Sub Enable(cap As Integer)
        End Sub

        Public Shared Sub Disable(cap As Integer)
        End Sub

        Public Shared Sub LogicOp(opcode As Integer)
        End Sub

        Public Shared Sub LineWidth(width As Single)
        End Sub

        Public Shared Sub Color3ub(red As Byte, green As Byte, blue As Byte)
        End Sub

        Public Shared Sub Vertex2d(x As Double, y As Double)
        End Sub

        Public Shared Sub Vertex3d(x As Double, y As Double, z As Double)
        End Sub

    End Class

End Namespace
