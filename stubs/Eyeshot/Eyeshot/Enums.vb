' Stand-in for devDept.Eyeshot, written from the program's callers (EdgeGrinding): enumerations of the viewport control.

Namespace devDept.Eyeshot

    ''' <summary>What the mouse does in the viewport. The program sets some modes by number (Form1.7.vb:
    ''' 7 by box, 8 by polygon, 13 by box enclosed, 14 by polygon enclosed), so those keep these numbers.</summary>
    Public Enum actionType
        None = 0
        SelectByPick = 1
        SelectVisibleByPick = 2
        Zoom = 3
        Pan = 4
        Rotate = 5
        ZoomWindow = 6
        SelectByBox = 7
        SelectByPolygon = 8
        SelectVisibleByBox = 9
        SelectVisibleByPolygon = 10
        PanHorizontalVertical = 11
        PanInPlane = 12
        SelectByBoxEnclosed = 13
        SelectByPolygonEnclosed = 14
        PanVertical = 15
    End Enum

    ''' <summary>Standard views. The stand-in always shows the plan (top) view.</summary>
    Public Enum viewType
        Top = 0
        Bottom
        Front
        Rear
        Left
        Right
        Isometric
        Dimetric
        Trimetric
        Axonometric
        Other
    End Enum

    Public Enum displayType
        Wireframe = 0
        Shaded
        Rendered
        Flat
        HiddenLines
    End Enum

    Public Enum projectionType
        Perspective = 0
        Orthographic
    End Enum

    Public Enum shadowType
        None = 0
        Playback
        Realtime
    End Enum

    Public Enum originSymbolStyleType
        Ball = 0
        CoordinateSystem
    End Enum

End Namespace
