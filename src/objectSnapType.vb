''' <summary>
''' Snap modes numbered 0–10; None is the default, and All is a single value, not a combination.
''' </summary>
Friend Enum objectSnapType As Integer
    None = 0
    Point = 1
    EndPoint = 2
    Mid = 3
    Center = 4
    Quad = 5
    Tangent = 6
    Intersection = 7
    Perpendicular = 8
    Nearest = 9
    All = 10
End Enum
