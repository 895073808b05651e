Option Explicit On
''' <summary>
''' SpanMode: a wide picture picked for a later monitor is sent back for another pick (Discard) or
''' kept on that monitor (Shrink).
''' </summary>
Public Enum SpanModeEnums
    Discard = 0
    Shrink = 1
End Enum

''' <summary>
''' CollageMode: 0 builds a Collage1D, any other value a Collage2D.
''' </summary>
Public Enum CollageModeEnums
    Mode1D = 0
    Mode2D = 1
End Enum

''' <summary>
''' 2DDirection: the side of the remaining area that a 2D collage strip lies along.
''' </summary>
Public Enum TileDirectionEnums
    [Short] = 0
    [Long] = 1
    Random = 2
End Enum
