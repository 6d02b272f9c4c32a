' Stand-in for devDept.Eyeshot, written from the program's callers (mesh index types of devDept.Geometry).

Namespace devDept.Geometry

    ''' <summary>Indices of the two ends of a mesh edge in a vertex array.</summary>
    Public Class IndexLine

        Public Property V1 As Integer
        Public Property V2 As Integer

        Friend Sub New(v1 As Integer, v2 As Integer)
            Me.V1 = v1
            Me.V2 = v2
        End Sub

    End Class

    ''' <summary>Indices of the three corners of a mesh triangle in a vertex array.</summary>
    Public Class IndexTriangle

        Public Property V1 As Integer
        Public Property V2 As Integer
        Public Property V3 As Integer

        Public Sub New()
        End Sub

        Public Sub New(v1 As Integer, v2 As Integer, v3 As Integer)
            Me.V1 = v1
            Me.V2 = v2
            Me.V3 = v3
        End Sub

    End Class

    ''' <summary>A triangle with one colour.</summary>
    Public Class ColorTriangle
        Inherits IndexTriangle

        Public Property R As Byte
        Public Property G As Byte
        Public Property B As Byte

        Friend Sub New(v1 As Integer, v2 As Integer, v3 As Integer)
            MyBase.New(v1, v2, v3)
        End Sub

    End Class

    ''' <summary>A triangle with texture coordinate indices.</summary>
    Public Class RichTriangle
        Inherits IndexTriangle

        Public Property T1 As Integer
        Public Property T2 As Integer
        Public Property T3 As Integer

        Friend Sub New(v1 As Integer, v2 As Integer, v3 As Integer)
            MyBase.New(v1, v2, v3)
        End Sub

    End Class

    ''' <summary>A triangle with normal indices per corner (the same as the vertex indices unless set).</summary>
    Public Class SmoothTriangle
        Inherits IndexTriangle

        Public Property N1 As Integer
        Public Property N2 As Integer
        Public Property N3 As Integer

        Public Sub New(v1 As Integer, v2 As Integer, v3 As Integer)
            MyBase.New(v1, v2, v3)
            N1 = v1
            N2 = v2
            N3 = v3
        End Sub

    End Class

    ''' <summary>A smooth triangle with one colour.</summary>
    Public Class ColorSmoothTriangle
        Inherits SmoothTriangle

        Public Property R As Byte
        Public Property G As Byte
        Public Property B As Byte

        Friend Sub New(v1 As Integer, v2 As Integer, v3 As Integer)
            MyBase.New(v1, v2, v3)
        End Sub

    End Class

    ''' <summary>A smooth triangle with texture coordinate indices.</summary>
    Public Class RichSmoothTriangle
        Inherits SmoothTriangle

        Public Property T1 As Integer
        Public Property T2 As Integer
        Public Property T3 As Integer

        Friend Sub New(v1 As Integer, v2 As Integer, v3 As Integer)
            MyBase.New(v1, v2, v3)
        End Sub

    End Class

End Namespace
