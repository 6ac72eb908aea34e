''' <summary>
''' Holds application-wide defaults and limits for tracks, markers, color coding, previews, photo
''' links, distance circles, walk navigation, recent files, the map start position and zoom, the
''' slope chart and panel types. Walk settings come as default/_MIN/_MAX triples that bound each
''' value, zoom runs from 0 to 24 and starts at 10, and the slope chart spans -30 to 30. Distance
''' circle colours are hex strings with a separate alpha value. DEFAULT_PREVIEW_BORDERCOLOR is a
''' public field rather than a constant, because Color cannot be Const, so code can change it at run
''' time.
''' </summary>
Module default_value
    Public DEFAULT_PREVIEW_BORDERCOLOR As Color = Color.Black

    '' Rendering Constant
    Public Const DEFAULT_TIMEZONE As String = "Tokyo Standard Time"

    '' Track

    ' main
    Public Const DEFAULT_TRACK_WIDTH As Integer = 5
    Public Const DEFAULT_TRACK_GAP As Single = 0.0F
    Public Const DEFAULT_TRACK_TRANS As Integer = 100

    '' Marker

    ' main
    Public Const DEFAULT_MARKER_STEP As Integer = 1
    Public Const DEFAULT_MARKER_SIZE As Integer = 11
    Public Const DEFAULT_MARKER_WIDTH As Integer = 6
    Public Const DEFAULT_MARKER_TRANS As Integer = 100

    '' Color Coding

    ' display
    Public Const DEFAULT_VIEW_TRACK As Boolean = True
    Public Const DEFAULT_VIEW_MARKER As Boolean = True
    Public Const DEFAULT_VIEW_CHART As Boolean = True

    ' coding
    Public Const DEFAULT_COLOR_CODING As Integer = 0
    Public Const DEFAULT_COLOR_INTERVAL As Integer = 60
    Public Const DEFAULT_COLOR_GAP As Single = 1000.0F

    ' coloring
    Public Const DEFAULT_COLOR_TRACK As Boolean = True
    Public Const DEFAULT_COLOR_MARKER As Boolean = True

    '' other

    ' control 
    Public Const DEFAULT_MULTI_OVERLAY As Boolean = False
    Public Const DEFAULT_WAYPOINTS As Integer = 8
    Public Const DEFAULT_JSON_LOGGER_DELAY As Integer = 100

    ' Informatin / preview image key information
    Public Const DEFAULT_PREVIEW_BORDERSIZE As Integer = 4
    Public Const DEFAULT_PREVIEW_MAXWIDTH As Integer = 200
    Public Const DEFAULT_PREVIEW_OFFSETX As Integer = 30
    Public Const DEFAULT_PREVIEW_OFFSETY As Integer = 30
    Public Const DEFAULT_PREVIEW_DIST As Integer = 10
    Public Const DEFAULT_PREVIEW_TIME As Integer = 10

    ' PhotoLink
    Public Const DEFAULT_PHOTOLINK_MARK_GPS As String = "🛰️"
    Public Const DEFAULT_HOTOLINK_MARK_SHOOT As String = "📷"
    Public Const DEFAULT_HOTOLINK_MARK_POS As String = "📍"
    Public Const DEFAULT_LINK_MODE As Boolean = True

    ' Distance Circle
    Public Const DEFAULT_DISTANCE_CIRCLE As Integer = 100
    Public Const DEFAULT_DISTANCE_CIRCLE_FILL As String = "#00FF00"
    Public Const DEFAULT_DISTANCE_CIRCLE_STROKE As String = "#008800"
    Public Const DEFAULT_DISTANCE_CIRCLE_FILL_APLHA As Integer = 30

    ' photo prefetch
    Public Const PHOTO_PREFETCH_ALL As Integer = -1

    ' Walk Navigation
    Public Const DEFAULT_WALK_NEAR As Integer = 0
    Public Const DEFAULT_WALK_NEAR_MIN As Integer = 0
    Public Const DEFAULT_WALK_NEAR_MAX As Integer = 1000
    Public Const DEFAULT_WALK_STEP As Integer = 1
    Public Const DEFAULT_WALK_STEP_MIN As Integer = 1
    Public Const DEFAULT_WALK_STEP_MAX As Integer = 100
    Public Const DEFAULT_WALK_INTV As Integer = 0
    Public Const DEFAULT_WALK_INTV_MIN As Integer = 0
    Public Const DEFAULT_WALK_INTV_MAX As Integer = 1000
    Public Const DEFAULT_WALK_PICH As Integer = 5
    Public Const DEFAULT_WALK_PICH_MIN As Integer = -90
    Public Const DEFAULT_WALK_PICH_MAX As Integer = 90
    Public Const DEFAULT_WALK_FOV As Integer = 90
    Public Const DEFAULT_WALK_FOV_MIN As Integer = 10
    Public Const DEFAULT_WALK_FOV_MAX As Integer = 100
    Public Const DEFAULT_WALK_DLAY As Integer = 3
    Public Const DEFAULT_WALK_DLAY_MIN As Integer = 0
    Public Const DEFAULT_WALK_DLAY_MAX As Integer = 1000
    Public Const DEFAULT_WALK_INTV_MIN_SV As Integer = 5

    Public Const MAX_RECENT_FILES As Integer = 9

    ' Map 
    Public Const DEFAULT_LATI As Double = 35.68114
    Public Const DEFAULT_LONG As Double = 139.767061
    Public Const ZOOM_MINIMUM As Integer = 0
    Public Const ZOOM_MAXIMUM As Integer = 24

    Public Const ZOOM_DEFAULT As Integer = 10

    ' slope chart
    Public Const DEFAULT_SLOPE_CHART_MAX As Double = 30
    Public Const DEFAULT_SLOPE_CHART_MIN As Double = -30

    ' panel type ( HUD )
    Public Const PANEL_HUD As String = "HUD"
    Public Const PANEL_TOOL As String = "TOOL"
    Public Const PANEL_GHOST As String = "GHOST"
    Public Const PANEL_DTE As String = "DTE"

    ' ghost line width
    Public Const GHOST_LINE_WIDTH As Single = 3.0F

End Module
