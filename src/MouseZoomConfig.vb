''' <summary>
''' Groups fixed zoom-view settings: a 320 by 320 size, a margin of 8, an interval of 16, a scale of
''' 4 and TopRight as the default corner, with a dotted cross of width 1 and a solid border of width
''' 2. All three colour constants share &amp;HFF000000, which as an Integer literal is a negative
''' value. MouseZoomPosition lists four corners, numbered from TopLeft at zero.
''' </summary>
Public Module MouseZoomConfig
    Public Const MOUSE_ZOOM_FORM_WIDTH As Integer = 320
    Public Const MOUSE_ZOOM_FORM_HEIGHT As Integer = 320
    Public Const MOUSE_ZOOM_MARGIN As Integer = 8
    Public Const MOUSE_ZOOM_UPDATE_INTERVAL As Integer = 16
    Public Const MOUSE_ZOOM_DEFAULT_SCALE As Integer = 4
    Public Const MOUSE_ZOOM_DEFAULT_POSITION As MouseZoomPosition = MouseZoomPosition.TopRight
    Public Const MOUSE_ZOOM_DEFAULT_INVERT_CROSS As Boolean = False
    Public Const MOUSE_ZOOM_CROSS_COLOR As Integer = &HFF000000
    Public Const MOUSE_ZOOM_CROSS_STYLE As Drawing.Drawing2D.DashStyle = Drawing.Drawing2D.DashStyle.Dot
    Public Const MOUSE_ZOOM_CROSS_WIDTH As Single = 1.0
    Public Const MOUSE_ZOOM_BORDER_COLOR As Integer = &HFF000000
    Public Const MOUSE_ZOOM_BORDER_STYLE As Drawing.Drawing2D.DashStyle = Drawing.Drawing2D.DashStyle.Solid
    Public Const MOUSE_ZOOM_BORDER_WIDTH As Single = 2.0
    Public Const MOUSE_ZOOM_BACKGROUND_COLOR As Integer = &HFF000000
End Module

Public Enum MouseZoomPosition
    TopLeft
    TopRight
    BottomLeft
    BottomRight
End Enum
