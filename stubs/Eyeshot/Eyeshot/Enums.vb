' Stand-in for devDept.Eyeshot, written from the program's callers (EdgeGrinding): enumerations of the viewport control.

Namespace devDept.Eyeshot

    ''' <summary>What the mouse does in the viewport.</summary>
    Public Enum actionType
        None = 0
        SelectByPick
        SelectByBox
        SelectByPolygon
        SelectVisibleByPick
        SelectVisibleByBox
        SelectVisibleByPolygon
        Zoom
        Pan
        PanHorizontalVertical
        PanInPlane
        PanVertical
        Rotate
        ZoomWindow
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
