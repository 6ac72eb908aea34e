' Builds ghost replays that place a second GPX track (the source rows) beside a base track row by
' row, matched on elapsed time since each track's start. A range is resolved first, from whole
' tracks, from explicit indices, or from start and goal lines drawn on the map.
' AddGhostTrackBySetting then builds a sequence with BuildGhostSequence and BuildGhostPoint,
' expands it to one point per base row with BuildGhostPoints, and precomputes a HUD frame for each
' row. Finished tracks are kept in the module-level _ghostTracks list, which the route,
' visibility, removal and chart functions read by marker id or by list position. BuildGhostPoint
' carries a by-reference source cursor that advances as rows are fed in time order, and all
' geometry uses a local flat-metre projection at 111320 m per degree of latitude.
Imports System.Collections.Generic
Imports GMap.NET
Imports GMap.NET.WindowsForms
Imports GMap.NET.WindowsForms.Markers

Public Module GhostManagerModule

    ''' <summary>
    ''' Values returned by GetGhostLineMode: NONE when no line is set, ONE when a single line is set
    ''' or both lines are identical, TWO when the start and goal lines differ.
    ''' </summary>
    Public Const GHOST_LINE_MODE_NONE As Integer = 0
    Public Const GHOST_LINE_MODE_ONE As Integer = 1
    Public Const GHOST_LINE_MODE_TWO As Integer = 2
    ''' <summary>
    ''' A map line given by two latitude/longitude endpoints. IsValid False means the line is unset,
    ''' and every resolver treats such a line as absent.
    ''' </summary>
    Public Structure T_GHOST_LINE
        Public IsValid As Boolean
        Public Lat1 As Double
        Public Lon1 As Double
        Public Lat2 As Double
        Public Lon2 As Double
    End Structure
    ''' <summary>
    ''' One ghost sample aligned to a base row. The builders overwrite Time with the base row's
    ''' time, so it is the base clock rather than the source timestamp.
    ''' </summary>
    Public Structure T_GHOST_POINT
        Public Time As Date

        Public Latitude As Double
        Public Longitude As Double
        Public Elevation As Double
        Public Speed As Double
        Public Distance As Double

        ''' <summary>
        ''' Progress values: a 16-wind heading label, metres and seconds left to the ghost goal,
        ''' seconds since the ghost start, and the equal-distance time difference worked out at the
        ''' end of BuildGhostPoint.
        ''' </summary>
        Public HeadLabel As String
        Public RemainDistance As Double
        Public ElapsedSeconds As Double
        Public RemainSeconds As Double
        Public TimeDiffSeconds As Double

        ''' <summary>
        ''' IsExact marks a point copied straight from one source row, with SourceIndexA equal to
        ''' SourceIndexB. SourceIndexA/B and SourceRatio locate the point on the source track (both
        ''' indices are -1 on the invalid template) and drive the interpolation of sensor values for
        ''' charts.
        ''' </summary>
        Public IsValid As Boolean
        Public IsExact As Boolean
        Public SourceIndexA As Integer
        Public SourceIndexB As Integer
        Public SourceRatio As Double
    End Structure
    ''' <summary>
    ''' Registry of every added ghost track. Chart functions address entries by list position;
    ''' removal and visibility address them by MarkerId.
    ''' </summary>
    Private ReadOnly _ghostTracks As New List(Of T_GHOST_TRACK)

    ''' <summary>
    ''' Counters behind CreateGhostMarkerId and CreateGhostTrackId. They are only incremented, never
    ''' reset by removal or ClearGhostTracks, so ids stay unique for the session.
    ''' </summary>
    Private _markerSeq As Integer = 0
    Private _trackSeq As Integer = 0

    ''' <summary>
    ''' Failure reasons reported by BuildGhostSequence and ResolveGhostEndpoints;
    ''' GetGhostBuildErrorMessage turns each into UI text.
    ''' </summary>
    Public Enum E_GHOST_BUILD_ERROR As Integer
        None = 0
        BaseDataEmpty = 1
        GhostDataEmpty = 2
        StartPointInvalid = 3
        EndPointInvalid = 4
        SequenceBuildFailed = 5
    End Enum
    ''' <summary>
    ''' How the ghost start is chosen. Nearest uses the range's GhostStartIndex and GhostStartRatio.
    ''' RawStart ignores them and uses source row 0 for the start anchor, start time, start distance
    ''' and scan cursor.
    ''' </summary>
    Public Enum E_GHOST_START_MODE As Integer
        Nearest = 0
        RawStart = 1
    End Enum

    ''' <summary>
    ''' Output of BuildGhostSequence. Points begins with StartPoint at BaseStartIndex and has one
    ''' entry for each base row from there to the last base row. EndPoint is the goal anchor, kept
    ''' for holding the ghost after its goal.
    ''' </summary>
    Public Structure T_GHOST_SEQUENCE
        Public IsValid As Boolean
        Public ErrorCode As E_GHOST_BUILD_ERROR
        Public ErrorMessageUi As String

        Public BaseStartIndex As Integer
        Public BaseEndIndex As Integer

        Public StartPoint As T_GHOST_POINT
        Public EndPoint As T_GHOST_POINT
        ''' <summary>
        ''' Source row just after the goal segment, clamped into the source list; it stays -1 when
        ''' the build fails.
        ''' </summary>
        Public AfterGoalRawStartIndex As Integer

        Public Points As List(Of T_GHOST_POINT)
    End Structure
    ''' <summary>
    ''' Matched stretch of both tracks. Base bounds are whole rows. Each ghost bound is a row index
    ''' plus a 0..1 ratio toward the next row, so index 7 with ratio 0.25 means a quarter of the way
    ''' from source row 7 to row 8. Of the resolvers here, only ResolveGhostRangeByLine sets
    ''' non-zero ratios.
    ''' </summary>
    Public Structure T_GHOST_RANGE
        Public BaseStartIndex As Integer
        Public BaseEndIndex As Integer

        Public GhostStartIndex As Integer
        Public GhostStartRatio As Double
        Public GhostEndIndex As Integer
        Public GhostEndRatio As Double

        Public IsValid As Boolean
    End Structure

    ''' <summary>
    ''' Result of a crossing or nearest-point search: the segment IndexA to IndexB (IndexB is IndexA
    ''' + 1, or both are equal for a single row), the position along that segment, and the distance
    ''' in metres, which is 0 for a true crossing.
    ''' </summary>
    Public Structure T_GHOST_LINE_HIT
        Public IsHit As Boolean
        Public IndexA As Integer
        Public IndexB As Integer
        Public Ratio As Double
        Public DistanceM As Double
    End Structure
    ''' <summary>
    ''' Intermediate result of ResolveGhostEndpoints: the start and goal anchor points plus the
    ''' source rows that bracket each anchor. The B indices are clamped to the last source row.
    ''' </summary>
    Public Structure T_GHOST_ENDPOINTS
        Public IsValid As Boolean
        Public ErrorCode As E_GHOST_BUILD_ERROR
        Public ErrorMessageUi As String
        Public BaseStartIndex As Integer
        Public BaseEndIndex As Integer
        Public StartPoint As T_GHOST_POINT
        Public EndPoint As T_GHOST_POINT
        Public StartAIndex As Integer
        Public StartBIndex As Integer
        Public EndAIndex As Integer
        Public EndBIndex As Integer
    End Structure

    ''' <summary>
    ''' Pairs a ghost point with the HUD values for the same base row; BuildGhostFrames builds one
    ''' frame per row.
    ''' </summary>
    Public Structure T_GHOST_FRAME
        Public Point As T_GHOST_POINT
        Public Hud As T_GHOST_HUD_DATA
    End Structure

    ''' <summary>
    ''' State of one added ghost. SourceRows is the track's own list of the source rows. Points and
    ''' Frames are index-aligned with the base rows used at build time, so Points(i) belongs to base
    ''' row i.
    ''' </summary>
    Public Class T_GHOST_TRACK
        Public Name As String = ""
        Public Visible As Boolean = True

        Public GhostIndex As Integer = 0
        Public SourceFileName As String = ""

        ''' <summary>
        ''' MarkerId names the map marker and TrackId names the route; RemoveGhostTrack,
        ''' SetGhostVisible and the route helpers find map objects by these ids.
        ''' </summary>
        Public MarkerId As String = ""
        Public TrackId As String = ""

        Public MarkerPngPath As String = ""
        ''' <summary>
        ''' Overlay the ghost was added on. ClearGhostTracks prefers it over the overlay passed in.
        ''' </summary>
        Public Overlay As GMap.NET.WindowsForms.GMapOverlay = Nothing

        ''' <summary>
        ''' Alpha of the cursor marker; AddGhostTrackBySetting clamps it to 0..255.
        ''' </summary>
        Public CursorOpacity As Integer = 128

        Public ShowCursor As Boolean = True
        Public ShowTrack As Boolean = True

        Public Range As GhostManagerModule.T_GHOST_RANGE
        Public StartMode As E_GHOST_START_MODE = E_GHOST_START_MODE.Nearest

        ''' <summary>
        ''' Distances from which the base and ghost counters start. HUD and chart distances are
        ''' measured from these values and clamped at zero.
        ''' </summary>
        Public BaseStartDistance As Double = 0.0
        Public GhostStartDistance As Double = 0.0

        ''' <summary>
        ''' Source rows as copied by CloneRows. The range indices, the after-goal rebuild and the
        ''' chart interpolation all index into this list.
        ''' </summary>
        Public SourceRows As List(Of frmMain.T_GPX_LISTITEM) = Nothing
        Public Sequence As GhostManagerModule.T_GHOST_SEQUENCE
        Public Points As List(Of GhostManagerModule.T_GHOST_POINT) = Nothing
        Public Frames As List(Of GhostManagerModule.T_GHOST_FRAME) = Nothing

    End Class
    ''' <summary>
    ''' Maps a build error code to UI text. None gives an empty string. SequenceBuildFailed has no
    ''' case of its own, so it falls through to the generic message.
    ''' </summary>
    Public Function GetGhostBuildErrorMessage(ByVal code As E_GHOST_BUILD_ERROR) As String

        Select Case code

            Case E_GHOST_BUILD_ERROR.None
                Return ""

            Case E_GHOST_BUILD_ERROR.BaseDataEmpty
                Return "Base data is empty"

            Case E_GHOST_BUILD_ERROR.GhostDataEmpty
                Return "Ghost data is empty"

            Case E_GHOST_BUILD_ERROR.StartPointInvalid
                Return "Could not determine the ghost start point"

            Case E_GHOST_BUILD_ERROR.EndPointInvalid
                Return "Could not determine the ghost goal point"

            Case Else
                Return "Could not build ghost data"

        End Select

    End Function
    ''' <summary>
    ''' Returns the live list itself, so a caller that adds or removes entries changes the module's
    ''' registry directly.
    ''' </summary>
    Public Function GetGhostTracks() As List(Of T_GHOST_TRACK)

        Return _ghostTracks

    End Function

    ''' <summary>
    ''' Classifies the lines set on the map form. Two valid lines that match endpoint for endpoint,
    ''' in either order, count as ONE rather than TWO. A form of Nothing gives NONE.
    ''' </summary>
    Public Function GetGhostLineMode(ByVal frm As frmMap) As Integer

        If frm Is Nothing Then
            CM.DebOut("[GLM][END][Mode=NONE]", CM.LVL_DEBUG)
            Return GHOST_LINE_MODE_NONE
        End If

        If frm.GhostStartLine.IsValid AndAlso frm.GhostGoalLine.IsValid Then

            If IsSameGhostLine(frm.GhostStartLine, frm.GhostGoalLine) Then
                CM.DebOut("[GLM][END][Mode=ONE]", CM.LVL_DEBUG)
                Return GHOST_LINE_MODE_ONE
            Else
                CM.DebOut("[GLM][END][Mode=TWO]", CM.LVL_DEBUG)
                Return GHOST_LINE_MODE_TWO
            End If

        End If

        If frm.GhostStartLine.IsValid OrElse frm.GhostGoalLine.IsValid Then
            CM.DebOut("[GLM][END][Mode=ONE]", CM.LVL_DEBUG)
            Return GHOST_LINE_MODE_ONE
        End If

        CM.DebOut("[GLM][END][Mode=NONE]", CM.LVL_DEBUG)
        Return GHOST_LINE_MODE_NONE

    End Function
    ''' <summary>
    ''' Picks the single line to use when only one is needed: the start line when valid, otherwise
    ''' the goal line, otherwise an invalid line.
    ''' </summary>
    Public Function GetActiveGhostLine(ByVal frm As frmMap) As T_GHOST_LINE

        Dim ret As New T_GHOST_LINE
        ret.IsValid = False

        If frm Is Nothing Then
            CM.DebOut("[GAL][END][Line=None]", CM.LVL_DEBUG)
            Return ret
        End If

        If frm.GhostStartLine.IsValid Then
            CM.DebOut("[GAL][END][Line=Start]", CM.LVL_DEBUG)
            Return frm.GhostStartLine
        End If

        If frm.GhostGoalLine.IsValid Then
            CM.DebOut("[GAL][END][Line=Goal]", CM.LVL_DEBUG)
            Return frm.GhostGoalLine
        End If

        CM.DebOut("[GAL][END][Line=None]", CM.LVL_DEBUG)
        Return ret

    End Function
    ''' <summary>
    ''' Two lines are the same when their endpoints match either in order or swapped, so a line
    ''' drawn in the opposite direction still matches. The comparison is exact Double equality with
    ''' no tolerance, and an invalid line never matches.
    ''' </summary>
    Private Function IsSameGhostLine(ByVal lineA As T_GHOST_LINE, ByVal lineB As T_GHOST_LINE) As Boolean

        If Not lineA.IsValid Then Return False
        If Not lineB.IsValid Then Return False

        If lineA.Lat1 = lineB.Lat1 AndAlso
       lineA.Lon1 = lineB.Lon1 AndAlso
       lineA.Lat2 = lineB.Lat2 AndAlso
       lineA.Lon2 = lineB.Lon2 Then
            Return True
        End If

        If lineA.Lat1 = lineB.Lat2 AndAlso
       lineA.Lon1 = lineB.Lon2 AndAlso
       lineA.Lat2 = lineB.Lat1 AndAlso
       lineA.Lon2 = lineB.Lon1 Then
            Return True
        End If

        Return False

    End Function
    ''' <summary>
    ''' Template for a failed range, with every index -1 and IsValid False, so callers can return it
    ''' unchanged from any early exit.
    ''' </summary>
    Private Function CreateInvalidGhostRange() As T_GHOST_RANGE
        Return New T_GHOST_RANGE With {
    .BaseStartIndex = -1,
    .BaseEndIndex = -1,
    .GhostStartIndex = -1,
    .GhostStartRatio = 0,
    .GhostEndIndex = -1,
    .GhostEndRatio = 0,
    .IsValid = False
}
    End Function
    ''' <summary>
    ''' Returns the first row after the first segment that truly intersects line, or -1 if there is
    ''' none. Tolerance 0 means near misses do not count. For a crossing between rows 4 and 5 the
    ''' result is 5.
    ''' </summary>
    Public Function FindFirstCrossIndex(ByVal rows As List(Of frmMain.T_GPX_LISTITEM),
                                    ByVal line As T_GHOST_LINE) As Integer

        Dim hit As GhostManagerModule.T_GHOST_LINE_HIT

        CM.DebOut("[CR1][STA][Rows=" & If(rows Is Nothing, -1, rows.Count) & "]", CM.LVL_DEBUG)

        If rows Is Nothing Then
            CM.DebOut("[CR1][END][Index=-1][Reason=NotFound]", CM.LVL_DEBUG)
            Return -1
        End If
        ' At least two rows are needed to form a segment.
        If rows.Count < 2 Then
            CM.DebOut("[CR1][END][Index=-1][Reason=NotFound]", CM.LVL_DEBUG)
            Return -1
        End If
        If Not line.IsValid Then
            CM.DebOut("[CR1][END][Index=-1][Reason=NotFound]", CM.LVL_DEBUG)
            Return -1
        End If

        hit = GhostManagerModule.FindFirstGhostLineCrossing(
        rows,
        line,
        0,
        0,
        "CR1")

        If Not hit.IsHit Then
            CM.DebOut("[CR1][END][Index=-1][Reason=NotFound]", CM.LVL_DEBUG)
            Return -1
        End If

        ' IndexB, not IndexA, is returned, so the start of a range is the first recorded row after
        ' the line.
        CM.DebOut("[CR1][HIT][Index=" & hit.IndexB & "]", CM.LVL_DEBUG)
        Return hit.IndexB

    End Function

    ''' <summary>
    ''' Like FindFirstCrossIndex, but the scan starts at the segment that begins at afterIndex + 1.
    ''' With afterIndex 5 the first segment checked is rows 6 to 7, so any index returned is at
    ''' least afterIndex + 2.
    ''' </summary>
    Public Function FindNextCrossIndex(ByVal rows As List(Of frmMain.T_GPX_LISTITEM),
                                   ByVal line As T_GHOST_LINE,
                                   ByVal afterIndex As Integer) As Integer

        Dim hit As GhostManagerModule.T_GHOST_LINE_HIT
        Dim fromIdx As Integer

        CM.DebOut("[CR2][STA][After=" & afterIndex & "]" &
              "[Rows=" & If(rows Is Nothing, -1, rows.Count) & "]", CM.LVL_DEBUG)

        If rows Is Nothing Then
            CM.DebOut("[CR2][END][Index=-1][Reason=NotFound]", CM.LVL_DEBUG)
            Return -1
        End If
        If rows.Count < 2 Then
            CM.DebOut("[CR2][END][Index=-1][Reason=NotFound]", CM.LVL_DEBUG)
            Return -1
        End If
        If Not line.IsValid Then
            CM.DebOut("[CR2][END][Index=-1][Reason=NotFound]", CM.LVL_DEBUG)
            Return -1
        End If

        ' If afterIndex + 1 is past the last segment start (Count - 2), no full segment is left to
        ' scan.
        fromIdx = afterIndex + 1
        If fromIdx < 0 Then fromIdx = 0
        If fromIdx > rows.Count - 2 Then
            CM.DebOut("[CR2][END][Index=-1][Reason=NotFound]", CM.LVL_DEBUG)
            Return -1
        End If

        hit = GhostManagerModule.FindFirstGhostLineCrossing(
        rows,
        line,
        fromIdx,
        0,
        "CR2")

        If Not hit.IsHit Then
            CM.DebOut("[CR2][END][Index=-1][Reason=NotFound]", CM.LVL_DEBUG)
            Return -1
        End If

        CM.DebOut("[CR2][HIT][Index=" & hit.IndexB & "]", CM.LVL_DEBUG)
        Return hit.IndexB

    End Function

    ''' <summary>
    ''' Uses both tracks whole: base rows 0 to last and ghost rows 0 to last, with zero ratios. Each
    ''' list needs at least two rows.
    ''' </summary>
    Public Function ResolveGhostRangeNoLine(ByVal baseRows As List(Of frmMain.T_GPX_LISTITEM),
                                    ByVal sourceRows As List(Of frmMain.T_GPX_LISTITEM)) As T_GHOST_RANGE

        Dim ret As New T_GHOST_RANGE

        CM.DebOut("[RG0][STA][BaseRows=" & If(baseRows Is Nothing, -1, baseRows.Count) & "]" &
              "[GhostRows=" & If(sourceRows Is Nothing, -1, sourceRows.Count) & "]", CM.LVL_DEBUG)

        ret = CreateInvalidGhostRange()

        If baseRows Is Nothing Then
            CM.DebOut("[RG0][NG ][Reason=BaseRows]", CM.LVL_DEBUG)
            Return ret
        End If

        If sourceRows Is Nothing Then
            CM.DebOut("[RG0][NG ][Reason=GhostRows]", CM.LVL_DEBUG)
            Return ret
        End If

        If baseRows.Count < 2 Then
            CM.DebOut("[RG0][NG ][Reason=BaseRows]", CM.LVL_DEBUG)
            Return ret
        End If

        If sourceRows.Count < 2 Then
            CM.DebOut("[RG0][NG ][Reason=GhostRows]", CM.LVL_DEBUG)
            Return ret
        End If

        ' Index and ratio 0 mean the very first row, and the end index with ratio 0 means the very
        ' last row.
        ret.BaseStartIndex = 0
        ret.BaseEndIndex = baseRows.Count - 1

        ret.GhostStartIndex = 0
        ret.GhostStartRatio = 0

        ret.GhostEndIndex = sourceRows.Count - 1
        ret.GhostEndRatio = 0

        ret.IsValid = True

        CM.DebOut("[RG0][END]" &
            "[Base=" & ret.BaseStartIndex & "-" & ret.BaseEndIndex & "]" &
            "[Ghost=" & ret.GhostStartIndex & "-" & ret.GhostEndIndex & "]" &
            "[Valid=True]", CM.LVL_DEBUG)

        Return ret

    End Function

    ''' <summary>
    ''' Uses one line as both start and goal. On the base and ghost tracks separately, the first
    ''' crossing starts the range and the next crossing of the same line ends it. Ghost ratios stay
    ''' 0, so each bound sits exactly on the first row after its crossing.
    ''' </summary>
    Public Function ResolveGhostRangeOneLine(ByVal baseRows As List(Of frmMain.T_GPX_LISTITEM),
                                    ByVal sourceRows As List(Of frmMain.T_GPX_LISTITEM),
                                    ByVal line As T_GHOST_LINE) As T_GHOST_RANGE

        Dim ret As New T_GHOST_RANGE

        Dim baseStartIdx As Integer
        Dim baseEndIdx As Integer
        Dim ghostStartIdx As Integer
        Dim ghostEndIdx As Integer

        CM.DebOut("[RG1][STA][BaseRows=" & If(baseRows Is Nothing, -1, baseRows.Count) & "]" &
              "[GhostRows=" & If(sourceRows Is Nothing, -1, sourceRows.Count) & "]", CM.LVL_DEBUG)

        ret = CreateInvalidGhostRange()

        If baseRows Is Nothing OrElse baseRows.Count < 2 Then
            CM.DebOut("[RG1][NG ][Reason=BaseStart]", CM.LVL_DEBUG)
            Return ret
        End If

        If sourceRows Is Nothing OrElse sourceRows.Count < 2 Then
            CM.DebOut("[RG1][NG ][Reason=GhostStart]", CM.LVL_DEBUG)
            Return ret
        End If

        If Not line.IsValid Then
            CM.DebOut("[RG1][NG ][Reason=BaseStart]", CM.LVL_DEBUG)
            Return ret
        End If

        ' Base and ghost are searched independently, so the two tracks need not have the same row
        ' count or cross at the same index.
        baseStartIdx = GhostManagerModule.FindFirstCrossIndex(baseRows, line)
        If baseStartIdx < 0 Then
            CM.DebOut("[RG1][NG ][Reason=BaseStart]", CM.LVL_DEBUG)
            Return ret
        End If

        baseEndIdx = GhostManagerModule.FindNextCrossIndex(baseRows, line, baseStartIdx)
        If baseEndIdx < 0 Then
            CM.DebOut("[RG1][NG ][Reason=BaseEnd]", CM.LVL_DEBUG)
            Return ret
        End If

        ghostStartIdx = GhostManagerModule.FindFirstCrossIndex(sourceRows, line)
        If ghostStartIdx < 0 Then
            CM.DebOut("[RG1][NG ][Reason=GhostStart]", CM.LVL_DEBUG)
            Return ret
        End If

        ghostEndIdx = GhostManagerModule.FindNextCrossIndex(sourceRows, line, ghostStartIdx)
        If ghostEndIdx < 0 Then
            CM.DebOut("[RG1][NG ][Reason=GhostEnd]", CM.LVL_DEBUG)
            Return ret
        End If

        CM.DebOut("[RG1][BAS][Start=" & baseStartIdx & "][End=" & baseEndIdx & "]", CM.LVL_DEBUG)
        CM.DebOut("[RG1][GHT][Start=" & ghostStartIdx & "][End=" & ghostEndIdx & "]", CM.LVL_DEBUG)

        ' Both ranges must run forward in index order before the range is marked valid.
        If Not (baseStartIdx < baseEndIdx AndAlso ghostStartIdx < ghostEndIdx) Then
            CM.DebOut("[RG1][NG ][Reason=Reverse]", CM.LVL_DEBUG)
            Return ret
        End If

        ret.BaseStartIndex = baseStartIdx
        ret.BaseEndIndex = baseEndIdx
        ret.GhostStartIndex = ghostStartIdx
        ret.GhostEndIndex = ghostEndIdx
        ret.IsValid = True

        CM.DebOut("[RG1][END]" &
            "[Base=" & ret.BaseStartIndex & "-" & ret.BaseEndIndex & "]" &
            "[Ghost=" & ret.GhostStartIndex & "-" & ret.GhostEndIndex & "]" &
            "[Valid=True]", CM.LVL_DEBUG)

        Return ret

    End Function

    ''' <summary>
    ''' Same as the one-line case, except that on each track the start is the first crossing of
    ''' startLine and the end is the next crossing of goalLine after it.
    ''' </summary>
    Public Function ResolveGhostRangeTwoLines(ByVal baseRows As List(Of frmMain.T_GPX_LISTITEM),
                                      ByVal sourceRows As List(Of frmMain.T_GPX_LISTITEM),
                                      ByVal startLine As T_GHOST_LINE,
                                      ByVal goalLine As T_GHOST_LINE) As T_GHOST_RANGE

        Dim ret As New T_GHOST_RANGE

        Dim baseStartIdx As Integer
        Dim baseEndIdx As Integer
        Dim ghostStartIdx As Integer
        Dim ghostEndIdx As Integer

        CM.DebOut("[RG2][STA][BaseRows=" & If(baseRows Is Nothing, -1, baseRows.Count) & "]" &
              "[GhostRows=" & If(sourceRows Is Nothing, -1, sourceRows.Count) & "]", CM.LVL_DEBUG)

        ret = CreateInvalidGhostRange()

        If baseRows Is Nothing OrElse baseRows.Count < 2 Then
            CM.DebOut("[RG2][NG ][Reason=BaseStart]", CM.LVL_DEBUG)
            Return ret
        End If

        If sourceRows Is Nothing OrElse sourceRows.Count < 2 Then
            CM.DebOut("[RG2][NG ][Reason=GhostStart]", CM.LVL_DEBUG)
            Return ret
        End If

        If Not startLine.IsValid Then
            CM.DebOut("[RG2][NG ][Reason=BaseStart]", CM.LVL_DEBUG)
            Return ret
        End If

        If Not goalLine.IsValid Then
            CM.DebOut("[RG2][NG ][Reason=BaseGoal]", CM.LVL_DEBUG)
            Return ret
        End If

        baseStartIdx = GhostManagerModule.FindFirstCrossIndex(baseRows, startLine)
        If baseStartIdx < 0 Then
            CM.DebOut("[RG2][NG ][Reason=BaseStart]", CM.LVL_DEBUG)
            Return ret
        End If

        ' The goal search starts after the start crossing, so a crossing of the goal line that
        ' happens before the start line is not used.
        baseEndIdx = GhostManagerModule.FindNextCrossIndex(baseRows, goalLine, baseStartIdx)
        If baseEndIdx < 0 Then
            CM.DebOut("[RG2][NG ][Reason=BaseGoal]", CM.LVL_DEBUG)
            Return ret
        End If

        ghostStartIdx = GhostManagerModule.FindFirstCrossIndex(sourceRows, startLine)
        If ghostStartIdx < 0 Then
            CM.DebOut("[RG2][NG ][Reason=GhostStart]", CM.LVL_DEBUG)
            Return ret
        End If

        ghostEndIdx = GhostManagerModule.FindNextCrossIndex(sourceRows, goalLine, ghostStartIdx)
        If ghostEndIdx < 0 Then
            CM.DebOut("[RG2][NG ][Reason=GhostGoal]", CM.LVL_DEBUG)
            Return ret
        End If

        CM.DebOut("[RG2][BAS][Start=" & baseStartIdx & "][Goal=" & baseEndIdx & "]", CM.LVL_DEBUG)
        CM.DebOut("[RG2][GHT][Start=" & ghostStartIdx & "][Goal=" & ghostEndIdx & "]", CM.LVL_DEBUG)

        If Not (baseStartIdx < baseEndIdx AndAlso ghostStartIdx < ghostEndIdx) Then
            CM.DebOut("[RG2][NG ][Reason=Reverse]", CM.LVL_DEBUG)
            Return ret
        End If

        ret.BaseStartIndex = baseStartIdx
        ret.BaseEndIndex = baseEndIdx
        ret.GhostStartIndex = ghostStartIdx
        ret.GhostEndIndex = ghostEndIdx
        ret.IsValid = True

        CM.DebOut("[RG2][END]" &
            "[Base=" & ret.BaseStartIndex & "-" & ret.BaseEndIndex & "]" &
            "[Ghost=" & ret.GhostStartIndex & "-" & ret.GhostEndIndex & "]" &
            "[Valid=True]", CM.LVL_DEBUG)

        Return ret

    End Function
    ''' <summary>
    ''' Builds a range from explicit indices after bounds checks. Ratios keep the 0 of the new
    ''' structure. A start equal to its end is accepted here, unlike the crossing-based resolvers.
    ''' </summary>
    Public Function ResolveGhostRangeByIndex(ByVal baseRows As List(Of frmMain.T_GPX_LISTITEM),
                     ByVal sourceRows As List(Of frmMain.T_GPX_LISTITEM),
                     ByVal baseStartIndex As Integer,
                     ByVal baseEndIndex As Integer,
                     ByVal ghostStartIndex As Integer,
                     ByVal ghostEndIndex As Integer) As T_GHOST_RANGE

        Dim ret As New T_GHOST_RANGE
        ret.BaseStartIndex = -1
        ret.BaseEndIndex = -1
        ret.GhostStartIndex = -1
        ret.GhostEndIndex = -1
        ret.IsValid = False

        If baseRows Is Nothing Then Return ret
        If sourceRows Is Nothing Then Return ret
        If baseRows.Count <= 0 Then Return ret
        If sourceRows.Count <= 0 Then Return ret

        ' A non-negative start that is at or below an end within the list also keeps the end
        ' non-negative, so the end needs no separate lower check.
        If baseStartIndex < 0 Then Return ret
        If baseEndIndex > baseRows.Count - 1 Then Return ret
        If baseStartIndex > baseEndIndex Then Return ret

        If ghostStartIndex < 0 Then Return ret
        If ghostEndIndex > sourceRows.Count - 1 Then Return ret
        If ghostStartIndex > ghostEndIndex Then Return ret

        ret.BaseStartIndex = baseStartIndex
        ret.BaseEndIndex = baseEndIndex
        ret.GhostStartIndex = ghostStartIndex
        ret.GhostEndIndex = ghostEndIndex
        ret.IsValid = True

        CM.DebOut("[GST][RNG][BASE:" & ret.BaseStartIndex & "-" & ret.BaseEndIndex & "]" &
      "[SRC:" & ret.GhostStartIndex & "-" & ret.GhostEndIndex & "][OK]", CM.LVL_DEBUG)

        Return ret

    End Function
    ''' <summary>
    ''' Convenience overload: no overlay, ghost index 0, no source file name, cursor alpha 128 of
    ''' 255, and both track and cursor shown.
    ''' </summary>
    Public Function AddGhostTrack(ByVal name As String,
                          ByVal markerPngPath As String,
                          ByVal baseRows As List(Of frmMain.T_GPX_LISTITEM),
                          ByVal sourceRows As List(Of frmMain.T_GPX_LISTITEM),
                          ByVal range As T_GHOST_RANGE,
                          Optional ByVal GhostHoldAtRange As Boolean = False,
                          Optional ByVal baseStartDistance As Double = -1,
                          Optional ByVal ghostStartDistance As Double = -1,
                          Optional ByVal startMode As E_GHOST_START_MODE = E_GHOST_START_MODE.Nearest) As Boolean

        Return AddGhostTrackBySetting(name,
                              markerPngPath,
                              baseRows,
                              sourceRows,
                              range,
                              GhostHoldAtRange,
                              baseStartDistance,
                              ghostStartDistance,
                              startMode,
                              Nothing,
                              0,
                              "",
                              128,
                              True,
                              True)

    End Function
    ''' <summary>
    ''' Builds a complete ghost and registers it. The steps run in order: validate, copy the source
    ''' rows, build the sequence, expand it to one point per base row, build the HUD frames, then
    ''' add the track to _ghostTracks. Any failure returns False and adds nothing. The range indices
    ''' are used to index baseRows and sourceRows directly, so they must lie within both lists.
    ''' </summary>
    Public Function AddGhostTrackBySetting(ByVal name As String,
                                   ByVal markerPngPath As String,
                                   ByVal baseRows As List(Of frmMain.T_GPX_LISTITEM),
                                   ByVal sourceRows As List(Of frmMain.T_GPX_LISTITEM),
                                   ByVal range As T_GHOST_RANGE,
                                   ByVal GhostHoldAtRange As Boolean,
                                   ByVal baseStartDistance As Double,
                                   ByVal ghostStartDistance As Double,
                                   ByVal startMode As E_GHOST_START_MODE,
                                   ByVal overlay As GMap.NET.WindowsForms.GMapOverlay,
                                   ByVal ghostIndex As Integer,
                                   ByVal sourceFileName As String,
                                   ByVal cursorOpacity As Integer,
                                   ByVal showTrack As Boolean,
                                   ByVal showCursor As Boolean) As Boolean

        Dim itm As T_GHOST_TRACK
        Dim validCount As Integer
        Dim exactCount As Integer
        Dim interpCount As Integer
        Dim i As Integer
        Dim ratio As Double

        If baseRows Is Nothing Then Return False
        If sourceRows Is Nothing Then Return False
        If baseRows.Count <= 0 Then Return False
        If sourceRows.Count <= 0 Then Return False
        If range.IsValid = False Then Return False

        ratio = range.GhostStartRatio
        CM.DebOut("[GST][ADD][STA]" &
        "[Index:" & ghostIndex & "]" &
        "[Name:" & name & "]" &
        "[BaseRows:" & baseRows.Count & "]" &
        "[SourceRows:" & sourceRows.Count & "]" &
        "[BaseRange:" & range.BaseStartIndex & "-" & range.BaseEndIndex & "]" &
        "[GhostRange:" & range.GhostStartIndex & "-" & range.GhostEndIndex & "]" &
        "[StartR:" & ratio.ToString("F6") & "]", CM.LVL_DEBUG)
        itm = New T_GHOST_TRACK
        itm.Name = If(name, "")
        itm.Visible = True
        itm.GhostIndex = ghostIndex
        itm.SourceFileName = If(sourceFileName, "")
        ' Ids are drawn before the build can fail, so a failed add still advances the counters.
        itm.MarkerId = CreateGhostMarkerId()
        itm.TrackId = CreateGhostTrackId()
        itm.MarkerPngPath = If(markerPngPath, "")
        itm.Overlay = overlay
        itm.CursorOpacity = cursorOpacity
        itm.ShowTrack = showTrack
        itm.ShowCursor = showCursor
        itm.Range = range
        itm.StartMode = startMode
        ' The track gets a new list holding the same row objects. The caller can later add, remove
        ' or reorder its own list without shifting the indices stored in Range, but field changes
        ' on the shared rows are still seen here.
        itm.SourceRows = CloneRows(sourceRows)
        If itm.CursorOpacity < 0 Then itm.CursorOpacity = 0
        If itm.CursorOpacity > 255 Then itm.CursorOpacity = 255

        If baseStartDistance < 0 Then
            itm.BaseStartDistance = baseRows(range.BaseStartIndex).Distance
        Else
            itm.BaseStartDistance = baseStartDistance
        End If

        If ghostStartDistance < 0 Then
            If startMode = E_GHOST_START_MODE.RawStart Then
                itm.GhostStartDistance = sourceRows(0).Distance
            Else
                itm.GhostStartDistance = GetGhostStartDistance(sourceRows, range, startMode)
            End If
        Else
            itm.GhostStartDistance = ghostStartDistance
        End If

        ' All ghost positions are worked out once here; the steps after this only reshape the
        ' sequence.
        itm.Sequence = BuildGhostSequence(baseRows, sourceRows, range, startMode)
        If Not itm.Sequence.IsValid Then
            CM.DebOut("[ERR][GST][ADD]" &
            "[Index:" & ghostIndex & "]" &
            "[Name:" & name & "]" &
            "[Sequence:" & itm.Sequence.ErrorCode.ToString & "]" &
            "[Msg:" & itm.Sequence.ErrorMessageUi & "]", CM.LVL_DEBUG)
            Return False
        End If

        ' Start distances for the HUD and chart counters: the base start row's distance, and the
        ' distance of the sequence's start anchor, which RawStart places at source row 0.
        itm.BaseStartDistance = baseRows(range.BaseStartIndex).Distance
        itm.GhostStartDistance = itm.Sequence.StartPoint.Distance
        ' GhostHoldAtRange decides only what rows before BaseStartIndex show here; rows after the
        ' goal already hold the goal anchor from the sequence build.
        itm.Points = BuildGhostPoints(baseRows, itm.Sequence, GhostHoldAtRange)

        ' Frames read tr.Points, so the points must be assigned before this call.
        itm.Frames = BuildGhostFrames(baseRows, itm)
        If itm.Frames Is Nothing Then
            CM.DebOut("[ERR][GST][ADD]" &
            "[Index:" & ghostIndex & "]" &
            "[Name:" & name & "]" &
            "[Frames:Nothing]", CM.LVL_DEBUG)
            Return False
        End If

        If itm.Points Is Nothing Then
            CM.DebOut("[ERR][GST][ADD]" &
            "[Index:" & ghostIndex & "]" &
            "[Name:" & name & "]" &
            "[Points:Nothing]", CM.LVL_DEBUG)
            Return False
        End If

        ' Later code indexes Points by base row index, so the build must produce exactly one point
        ' per base row.
        If itm.Points.Count <> baseRows.Count Then
            CM.DebOut("[ERR][GST][ADD]" &
            "[Index:" & ghostIndex & "]" &
            "[Name:" & name & "]" &
            "[PointCount:" & itm.Points.Count & "]" &
            "[BaseCount:" & baseRows.Count & "]", CM.LVL_DEBUG)
            Return False
        End If

        _ghostTracks.Add(itm)

        ' Counts valid exact and interpolated points, for the summary log only.
        validCount = 0
        exactCount = 0
        interpCount = 0
        For i = 0 To itm.Points.Count - 1
            If itm.Points(i).IsValid Then
                validCount += 1
                If itm.Points(i).IsExact Then
                    exactCount += 1
                Else
                    interpCount += 1
                End If
            End If
        Next

        CM.DebOut("[GST][ADD][END]" &
        "[Index:" & itm.GhostIndex & "]" &
        "[Name:" & itm.Name & "]" &
        "[MarkerId:" & itm.MarkerId & "]" &
        "[TrackId:" & itm.TrackId & "]" &
        "[Overlay:" & If(itm.Overlay Is Nothing, "", itm.Overlay.Id) & "]" &
        "[Valid:" & validCount & "]" &
        "[Exact:" & exactCount & "]" &
        "[Interp:" & interpCount & "]" &
        "[Total:" & itm.Points.Count & "]" &
        "[Track:" & itm.ShowTrack & "]" &
        "[Cursor:" & itm.ShowCursor & "]" &
        "[Opacity:" & itm.CursorOpacity & "]", CM.LVL_DEBUG)

        Return True

    End Function


    ''' <summary>
    ''' Returns the base start row's distance and the ghost start distance interpolated at
    ''' GhostStartIndex plus GhostStartRatio in Nearest mode. Both outputs are set to 0 before any
    ''' check, so a False result still leaves them defined.
    ''' </summary>
    Public Function ResolveGhostHudStartDistances(ByVal baseRows As List(Of frmMain.T_GPX_LISTITEM),
                                          ByVal sourceRows As List(Of frmMain.T_GPX_LISTITEM),
                                          ByVal range As T_GHOST_RANGE,
                                          ByVal startLine As T_GHOST_LINE,
                                          ByVal useInterpolatedCrossDist As Boolean,
                                          ByRef baseStartDistance As Double,
                                          ByRef ghostStartDistance As Double) As Boolean

        baseStartDistance = 0
        ghostStartDistance = 0

        If baseRows Is Nothing Then Return False
        If sourceRows Is Nothing Then Return False
        If baseRows.Count <= 0 Then Return False
        If sourceRows.Count <= 0 Then Return False
        If Not range.IsValid Then Return False

        ' Only the start indices are read here, so only they are bounds-checked.
        If range.BaseStartIndex < 0 OrElse range.BaseStartIndex > baseRows.Count - 1 Then Return False
        If range.GhostStartIndex < 0 OrElse range.GhostStartIndex > sourceRows.Count - 1 Then Return False

        baseStartDistance = baseRows(range.BaseStartIndex).Distance
        ghostStartDistance = GetGhostStartDistance(sourceRows, range, E_GHOST_START_MODE.Nearest)

        If useInterpolatedCrossDist Then
            CM.DebOut("[GST][DST][STA]" &
            "[Mode=NEA]" &
            "[Base:" & baseStartDistance.ToString("F2") & "]" &
            "[Ghost:" & ghostStartDistance.ToString("F2") & "]", CM.LVL_DEBUG)
        Else
            CM.DebOut("[GST][DST][STA]" &
            "[Mode=IDX]" &
            "[Base:" & baseStartDistance.ToString("F2") & "]" &
            "[Ghost:" & ghostStartDistance.ToString("F2") & "]", CM.LVL_DEBUG)
        End If

        Return True

    End Function

    ''' <summary>
    ''' Builds one frame per ghost point, pairing it with the HUD values for the same base row
    ''' index. On an out-of-memory or any other exception the user is shown a message and Nothing is
    ''' returned, which AddGhostTrackBySetting treats as failure. The Finally block closes the
    ''' progress stage on every path.
    ''' </summary>
    Private Function BuildGhostFrames(ByVal baseRows As List(Of frmMain.T_GPX_LISTITEM),
                               ByVal tr As T_GHOST_TRACK) As List(Of T_GHOST_FRAME)

        Dim frames As New List(Of T_GHOST_FRAME)
        Dim i As Integer
        Dim frame As T_GHOST_FRAME
        Dim stageName As String
        stageName = "Building Ghost Frames"

        If tr Is Nothing Then Return frames
        If baseRows Is Nothing Then Return frames
        If tr.Points Is Nothing Then Return frames

        ProgressHub.PROGRESS_BEGIN(stageName, False, "MAP", False)

        Try
            For i = 0 To tr.Points.Count - 1

                frame = New T_GHOST_FRAME
                frame.Point = tr.Points(i)
                frame.Hud = BuildGhostHudData(baseRows, tr, tr.Points(i), i)
                frames.Add(frame)

                ProgressHub.PROGRESS_UPDATEEX(i, tr.Points.Count - 1,
                                              stageName, 5, False, "MAP", False, 100)

            Next

        Catch oom As OutOfMemoryException
            CM.DebOut("[GST][FRM][ERR][OOM]" &
                      "[Points:" & tr.Points.Count & "]" &
                      "[Built:" & frames.Count & "]",
                      CM.LVL_ERR)

            CM.ErrMsg("Ghost generation was canceled because there was not enough memory to build frames.", "")
            Return Nothing

        Catch ex As Exception
            CM.DebOut("[GST][FRM][ERR][" & ex.Message & "]",
                      CM.LVL_ERR)

            CM.ErrMsg("Ghost generation failed while building frames.", "")
            Return Nothing

        Finally
            ProgressHub.PROGRESS_END(stageName, False, "MAP", False)
        End Try

        Return frames

    End Function

    ''' <summary>
    ''' Fills the base-side HUD values for any row in range, and the ghost-side values only when the
    ''' point is valid, so an invalid ghost still yields base data.
    ''' </summary>
    Private Function BuildGhostHudData(ByVal baseRows As List(Of frmMain.T_GPX_LISTITEM),
                               ByVal tr As T_GHOST_TRACK,
                               ByVal pt As T_GHOST_POINT,
                               ByVal index As Integer) As T_GHOST_HUD_DATA

        Dim hud As New T_GHOST_HUD_DATA
        Dim baseRow As frmMain.T_GPX_LISTITEM
        Dim goalRow As frmMain.T_GPX_LISTITEM

        If baseRows Is Nothing Then Return hud
        If tr Is Nothing Then Return hud
        If index < 0 Then Return hud
        If index > baseRows.Count - 1 Then Return hud

        ' The goal row is read for remaining distance and time, so the end index must be inside
        ' the base rows.
        If tr.Range.BaseEndIndex < 0 Then Return hud
        If tr.Range.BaseEndIndex > baseRows.Count - 1 Then Return hud

        baseRow = baseRows(index)
        goalRow = baseRows(tr.Range.BaseEndIndex)

        hud.GhostName = tr.Name
        hud.IsValid = pt.IsValid
        hud.IsExact = pt.IsExact

        hud.TimeBase = baseRow.TimeUtc

        hud.LatitudeBase = baseRow.Latitude

        hud.LongitudeBase = baseRow.Longitude

        hud.ElevationBase = baseRow.Elevation

        hud.SpeedBase = baseRow.Speed
        ' Distances count from each track's start distance. Example: base start 1000 m, this row
        ' 1500 m and goal row 4000 m give DistanceBase 500 and RemainDistanceBase 4000 - 1000 -
        ' 500 = 2500.
        hud.DistanceBase = Math.Max(0, baseRow.Distance - tr.BaseStartDistance)

        hud.HeadBase = baseRow.Heading
        hud.RemainDistanceBase = Math.Max(0, goalRow.Distance - tr.BaseStartDistance - hud.DistanceBase)
        ' Remaining base time runs to the goal row's timestamp and is floored at 0 for rows after
        ' the goal.
        hud.RemainTimeBaseSeconds = Math.Max(0, (goalRow.TimeUtc - baseRow.TimeUtc).TotalSeconds)

        If Not pt.IsValid Then Return hud

        hud.TimeGhost = pt.Time
        hud.LatitudeGhost = pt.Latitude
        hud.LongitudeGhost = pt.Longitude

        hud.ElevationGhost = pt.Elevation

        hud.SpeedGhost = pt.Speed

        hud.DistanceGhost = Math.Max(0, pt.Distance - tr.GhostStartDistance)

        hud.HeadGhost = pt.HeadLabel
        ' DistanceDiff is positive when the base has covered more distance from its start than the
        ' ghost has from its own start.
        hud.DistanceDiff = hud.DistanceBase - hud.DistanceGhost
        hud.SpeedDiff = baseRow.Speed - pt.Speed
        hud.ElevationDiff = baseRow.Elevation - pt.Elevation

        ' Straight-line gap in metres between the two positions at this row, as measured by
        ' GeoDistance.
        hud.PositionDiffMeters = GeoDistance.GetDistanceMeters(
            baseRow.Latitude,
            baseRow.Longitude,
            pt.Latitude,
            pt.Longitude)

        hud.RemainDistanceGhost = pt.RemainDistance
        hud.RemainTimeGhostSeconds = pt.RemainSeconds
        ' TimeGapSeconds compares the time left to each goal: ghost 120 s left and base 100 s left
        ' give +20.
        hud.TimeGapSeconds = hud.RemainTimeGhostSeconds - hud.RemainTimeBaseSeconds

        hud.TimeDiffSeconds = pt.TimeDiffSeconds
        hud.SourceIndexA = pt.SourceIndexA
        hud.SourceIndexB = pt.SourceIndexB

        Return hud

    End Function


    ''' <summary>
    ''' Removes the track with the given marker id, scanning from the end of the list and stopping
    ''' at the first match. Its marker and route come off the map only when an overlay is passed. An
    ''' empty id does nothing.
    ''' </summary>
    Public Sub RemoveGhostTrack(ByVal markerId As String,
                                ByVal overlay As GMap.NET.WindowsForms.GMapOverlay)

        Dim i As Integer
        Dim tr As T_GHOST_TRACK
        Dim stageName As String

        If markerId = "" Then Exit Sub

        stageName = "Removing Ghost"
        ProgressHub.PROGRESS_BEGIN(stageName, False, "MAP", False)

        For i = _ghostTracks.Count - 1 To 0 Step -1

            tr = _ghostTracks(i)
            If tr Is Nothing Then Continue For

            If String.Equals(tr.MarkerId, markerId, StringComparison.Ordinal) = True Then

                CM.DebOut("[GST][DEL]" &
              "[MarkerId:" & markerId & "]" &
              "[Name:" & tr.Name & "]", CM.LVL_DEBUG)
                If Not overlay Is Nothing Then
                    MapMarkerManager.RemoveMarkerById(overlay, tr.MarkerId)
                    RemoveGhostRouteById(overlay, tr.TrackId)
                End If
                _ghostTracks.RemoveAt(i)
                Exit For

            End If

            ProgressHub.PROGRESS_UPDATEEX(i, _ghostTracks.Count - 1, stageName, 5, False, "MAP", False, 100)
        Next

        ProgressHub.PROGRESS_END(stageName, False, "MAP", False)

    End Sub

    ''' <summary>
    ''' Removes every ghost's marker and route and then empties the registry. Each track's own
    ''' overlay is used when set, otherwise the overlay argument; a track with neither is dropped
    ''' from the list without touching the map.
    ''' </summary>
    Public Sub ClearGhostTracks(ByVal overlay As GMap.NET.WindowsForms.GMapOverlay)

        Dim ovl As GMap.NET.WindowsForms.GMapOverlay
        Dim i As Integer
        Dim tr As T_GHOST_TRACK
        Dim stageName As String

        CM.DebOut("[GST][CLR]" &
      "[Count:" & _ghostTracks.Count & "]", CM.LVL_DEBUG)

        stageName = "Clearing Ghost"
        ProgressHub.PROGRESS_BEGIN(stageName, False, "MAP", False)

        For i = 0 To _ghostTracks.Count - 1

            tr = _ghostTracks(i)

            If tr Is Nothing Then Continue For

            ovl = tr.Overlay

            If ovl Is Nothing Then ovl = overlay

            If Not ovl Is Nothing Then
                MapMarkerManager.RemoveMarkerById(ovl, tr.MarkerId)
                RemoveGhostRouteById(ovl, tr.TrackId)
            End If

        Next

        ProgressHub.PROGRESS_UPDATEEX(i, _ghostTracks.Count - 1, stageName, 5, False, "MAP", False, 100)

        _ghostTracks.Clear()

        ProgressHub.PROGRESS_END(stageName, False, "MAP", False)

    End Sub


    ''' <summary>
    ''' Sets Visible on the first track with the id. Hiding also removes its marker and route from
    ''' the overlay. Showing only sets the flag; EnsureGhostRouteByTrack, which skips hidden tracks,
    ''' can draw the route again.
    ''' </summary>
    Public Sub SetGhostVisible(ByVal markerId As String, ByVal visible As Boolean,
                               ByVal overlay As GMap.NET.WindowsForms.GMapOverlay)

        Dim i As Integer
        Dim tr As T_GHOST_TRACK

        If markerId = "" Then Exit Sub

        For i = 0 To _ghostTracks.Count - 1

            tr = _ghostTracks(i)

            If tr Is Nothing Then Continue For

            If String.Equals(tr.MarkerId, markerId, StringComparison.Ordinal) = True Then

                tr.Visible = visible

                CM.DebOut("[GST][VIS]" &
              "[MarkerId:" & markerId & "]" &
              "[Visible:" & visible & "]", CM.LVL_DEBUG)
                If visible = True OrElse overlay Is Nothing Then Exit For
                MapMarkerManager.RemoveMarkerById(overlay, tr.MarkerId)
                RemoveGhostRouteById(overlay, tr.TrackId)
                Exit For

            End If

        Next

    End Sub

    ''' <summary>
    ''' Source time at which the ghost clock starts: row 0 in RawStart, otherwise the time
    ''' interpolated GhostStartRatio of the way from GhostStartIndex to the next row. Date.MinValue
    ''' signals failure; callers test for it with = Nothing, which for a Date is the same value.
    ''' </summary>
    Private Function GetGhostStartTime(ByVal sourceRows As List(Of frmMain.T_GPX_LISTITEM),
                               ByVal range As T_GHOST_RANGE,
                               ByVal startMode As E_GHOST_START_MODE) As Date

        If sourceRows Is Nothing Then Return Date.MinValue
        If sourceRows.Count <= 0 Then Return Date.MinValue

        If startMode = E_GHOST_START_MODE.RawStart Then
            Return sourceRows(0).TimeUtc
        End If

        If range.GhostStartIndex < 0 Then Return Date.MinValue
        If range.GhostStartIndex > sourceRows.Count - 1 Then Return Date.MinValue

        ' The last row has no following row to interpolate toward, so its own value is used.
        If range.GhostStartIndex >= sourceRows.Count - 1 Then
            Return sourceRows(range.GhostStartIndex).TimeUtc
        End If

        Return LerpDate(sourceRows(range.GhostStartIndex).TimeUtc,
                sourceRows(range.GhostStartIndex + 1).TimeUtc,
                range.GhostStartRatio)

    End Function

    ''' <summary>
    ''' Distance counterpart of GetGhostStartTime; failures return 0.0.
    ''' </summary>
    Private Function GetGhostStartDistance(ByVal sourceRows As List(Of frmMain.T_GPX_LISTITEM),
                                   ByVal range As T_GHOST_RANGE,
                                   ByVal startMode As E_GHOST_START_MODE) As Double

        If sourceRows Is Nothing Then Return 0.0
        If sourceRows.Count <= 0 Then Return 0.0

        If startMode = E_GHOST_START_MODE.RawStart Then
            Return sourceRows(0).Distance
        End If

        If range.GhostStartIndex < 0 Then Return 0.0
        If range.GhostStartIndex > sourceRows.Count - 1 Then Return 0.0

        If range.GhostStartIndex >= sourceRows.Count - 1 Then
            Return sourceRows(range.GhostStartIndex).Distance
        End If

        ' Example: rows at 200 m and 260 m with ratio 0.5 give 230 m.
        Return LerpDouble(sourceRows(range.GhostStartIndex).Distance,
                  sourceRows(range.GhostStartIndex + 1).Distance,
                  range.GhostStartRatio)

    End Function

    ''' <summary>
    ''' End counterpart of GetGhostStartTime, using GhostEndIndex and GhostEndRatio; the start mode
    ''' has no effect on the end.
    ''' </summary>
    Private Function GetGhostEndTime(ByVal sourceRows As List(Of frmMain.T_GPX_LISTITEM),
                             ByVal range As T_GHOST_RANGE) As Date

        If sourceRows Is Nothing Then Return Date.MinValue
        If sourceRows.Count <= 0 Then Return Date.MinValue

        If range.GhostEndIndex < 0 Then Return Date.MinValue
        If range.GhostEndIndex > sourceRows.Count - 1 Then Return Date.MinValue

        If range.GhostEndIndex >= sourceRows.Count - 1 Then
            Return sourceRows(range.GhostEndIndex).TimeUtc
        End If

        Return LerpDate(sourceRows(range.GhostEndIndex).TimeUtc,
                sourceRows(range.GhostEndIndex + 1).TimeUtc,
                range.GhostEndRatio)

    End Function

    ''' <summary>
    ''' Distance at the goal, interpolated GhostEndRatio of the way from GhostEndIndex to the next
    ''' row; failures return 0.0.
    ''' </summary>
    Private Function GetGhostEndDistance(ByVal sourceRows As List(Of frmMain.T_GPX_LISTITEM),
                                 ByVal range As T_GHOST_RANGE) As Double

        If sourceRows Is Nothing Then Return 0.0
        If sourceRows.Count <= 0 Then Return 0.0

        If range.GhostEndIndex < 0 Then Return 0.0
        If range.GhostEndIndex > sourceRows.Count - 1 Then Return 0.0

        If range.GhostEndIndex >= sourceRows.Count - 1 Then
            Return sourceRows(range.GhostEndIndex).Distance
        End If

        Return LerpDouble(sourceRows(range.GhostEndIndex).Distance,
                  sourceRows(range.GhostEndIndex + 1).Distance,
                  range.GhostEndRatio)

    End Function

    ''' <summary>
    ''' Builds the goal anchor: the source position GhostEndRatio of the way from GhostEndIndex to
    ''' the next row, stamped with the base row's time. It is exact only when the end index is the
    ''' last source row; with a following row it is marked interpolated even at ratio 0.
    ''' </summary>
    Private Function CreateEndAnchorGhostPoint(ByVal baseRow As frmMain.T_GPX_LISTITEM,
                                       ByVal sourceRows As List(Of frmMain.T_GPX_LISTITEM),
                                       ByVal range As T_GHOST_RANGE) As T_GHOST_POINT

        Dim pt As T_GHOST_POINT
        Dim srcA As Integer
        Dim srcRatio As Double

        pt = CreateInvalidGhostPoint(baseRow)

        If sourceRows Is Nothing Then Return pt
        If sourceRows.Count <= 0 Then Return pt

        srcA = range.GhostEndIndex
        srcRatio = range.GhostEndRatio

        If srcA < 0 Then Return pt
        If srcA > sourceRows.Count - 1 Then Return pt

        If srcA >= sourceRows.Count - 1 Then
            FillGhostPointFromSource(pt, sourceRows(srcA), srcA)
            pt.Time = baseRow.TimeUtc
            pt.IsExact = True
            Return pt
        End If

        pt.Time = baseRow.TimeUtc
        pt.Latitude = LerpDouble(sourceRows(srcA).Latitude, sourceRows(srcA + 1).Latitude, srcRatio)
        pt.Longitude = LerpDouble(sourceRows(srcA).Longitude, sourceRows(srcA + 1).Longitude, srcRatio)
        pt.Elevation = LerpDouble(sourceRows(srcA).Elevation, sourceRows(srcA + 1).Elevation, srcRatio)
        pt.Speed = LerpDouble(sourceRows(srcA).Speed, sourceRows(srcA + 1).Speed, srcRatio)
        pt.Distance = LerpDouble(sourceRows(srcA).Distance, sourceRows(srcA + 1).Distance, srcRatio)
        ' The heading is the bearing of the whole source segment, turned into a 16-wind label.
        pt.HeadLabel = GpxFileIO.DegreesTo16Wind(
    CursorPinManager.BearingDegrees(
        sourceRows(srcA).Latitude,
        sourceRows(srcA).Longitude,
        sourceRows(srcA + 1).Latitude,
        sourceRows(srcA + 1).Longitude))
        pt.IsValid = True
        pt.IsExact = False
        pt.SourceIndexA = srcA
        pt.SourceIndexB = srcA + 1
        pt.SourceRatio = srcRatio

        Return pt

    End Function

    ''' <summary>
    ''' Puts an index/ratio pair into canonical form: the index is clamped to 0..rowCount-1, a
    ''' negative ratio is raised to 0, and a ratio of 1 or more moves onto the next row. Example
    ''' with 10 rows: index 3 with ratio 1.0 becomes index 4 with ratio 0, and index 9 with ratio
    ''' 1.0 stays at 9 with ratio 0. An empty list leaves both values untouched.
    ''' </summary>
    Private Sub NormalizeGhostRangeBoundary(ByRef srcIndex As Integer,
                                    ByRef srcRatio As Double,
                                    ByVal rowCount As Integer)

        If rowCount <= 0 Then Exit Sub

        If srcIndex < 0 Then
            srcIndex = 0
            srcRatio = 0
            Exit Sub
        End If

        If srcIndex > rowCount - 1 Then
            srcIndex = rowCount - 1
            srcRatio = 0
            Exit Sub
        End If

        If srcRatio < 0 Then
            srcRatio = 0
        End If

        If srcRatio >= 1.0 Then
            If srcIndex < rowCount - 1 Then
                srcIndex += 1
                srcRatio = 0
            Else
                srcRatio = 0
            End If
        End If

    End Sub

    ''' <summary>
    ''' Builds the start anchor with the base start row's time. RawStart copies source row 0
    ''' exactly. Nearest interpolates GhostStartRatio along the segment after GhostStartIndex and is
    ''' exact only on the last row.
    ''' </summary>
    Private Function CreateStartAnchorGhostPoint(ByVal baseRow As frmMain.T_GPX_LISTITEM,
                                         ByVal sourceRows As List(Of frmMain.T_GPX_LISTITEM),
                                         ByVal range As T_GHOST_RANGE,
                                         ByVal startMode As E_GHOST_START_MODE) As T_GHOST_POINT

        Dim pt As T_GHOST_POINT
        Dim srcA As Integer
        Dim srcRatio As Double

        pt = CreateInvalidGhostPoint(baseRow)

        If sourceRows Is Nothing Then Return pt
        If sourceRows.Count <= 0 Then Return pt

        If startMode = E_GHOST_START_MODE.RawStart Then
            FillGhostPointFromSource(pt, sourceRows(0), 0)
            pt.Time = baseRow.TimeUtc
            pt.IsExact = True
            Return pt
        End If

        srcA = range.GhostStartIndex
        srcRatio = range.GhostStartRatio

        If srcA < 0 Then Return pt
        If srcA > sourceRows.Count - 1 Then Return pt

        If srcA >= sourceRows.Count - 1 Then
            FillGhostPointFromSource(pt, sourceRows(srcA), srcA)
            pt.Time = baseRow.TimeUtc
            pt.IsExact = True
            Return pt
        End If

        pt.Time = baseRow.TimeUtc
        pt.Latitude = LerpDouble(sourceRows(srcA).Latitude, sourceRows(srcA + 1).Latitude, srcRatio)
        pt.Longitude = LerpDouble(sourceRows(srcA).Longitude, sourceRows(srcA + 1).Longitude, srcRatio)
        pt.Elevation = LerpDouble(sourceRows(srcA).Elevation, sourceRows(srcA + 1).Elevation, srcRatio)
        pt.Speed = LerpDouble(sourceRows(srcA).Speed, sourceRows(srcA + 1).Speed, srcRatio)
        pt.Distance = LerpDouble(sourceRows(srcA).Distance, sourceRows(srcA + 1).Distance, srcRatio)
        pt.HeadLabel = GpxFileIO.DegreesTo16Wind(
    CursorPinManager.BearingDegrees(
        sourceRows(srcA).Latitude,
        sourceRows(srcA).Longitude,
        sourceRows(srcA + 1).Latitude,
        sourceRows(srcA + 1).Longitude))
        pt.IsValid = True
        pt.IsExact = False
        pt.SourceIndexA = srcA
        pt.SourceIndexB = srcA + 1
        pt.SourceRatio = srcRatio

        Return pt

    End Function

    ''' <summary>
    ''' Public access to the goal anchor of a built track, using the track's own source rows and
    ''' range. Any missing input gives an invalid point that still carries the base row's time.
    ''' </summary>
    Public Function CreateEndAnchorPointForDisplay(ByVal baseRow As frmMain.T_GPX_LISTITEM,
                                           ByVal tr As T_GHOST_TRACK) As T_GHOST_POINT

        Dim pt As T_GHOST_POINT = CreateInvalidGhostPoint(baseRow)

        If tr Is Nothing Then Return pt
        If tr.SourceRows Is Nothing Then Return pt
        If tr.Range.IsValid = False Then Return pt

        Return CreateEndAnchorGhostPoint(baseRow,
                                 tr.SourceRows,
                                 tr.Range)

    End Function

    ''' <summary>
    ''' Expands the sequence to one point per base row. Rows before BaseStartIndex get an invalid
    ''' point, or a copy of the start anchor when GhostHoldAtRange is set. From BaseStartIndex on,
    ''' row i takes seq.Points(i - BaseStartIndex), so with BaseStartIndex 10 row 15 takes entry 5.
    ''' Every point is re-stamped with its base row's time.
    ''' </summary>
    Private Function BuildGhostPoints(ByVal baseRows As List(Of frmMain.T_GPX_LISTITEM),
                              ByVal seq As T_GHOST_SEQUENCE,
                              ByVal GhostHoldAtRange As Boolean) As List(Of T_GHOST_POINT)

        Dim ret As New List(Of T_GHOST_POINT)
        Dim i As Integer
        Dim itmIndex As Integer
        Dim pt As T_GHOST_POINT

        If baseRows Is Nothing Then Return ret
        If seq.Points Is Nothing Then Return ret
        If baseRows.Count <= 0 Then Return ret

        If seq.IsValid = False Then Return ret

        For i = 0 To baseRows.Count - 1
            pt = CreateInvalidGhostPoint(baseRows(i))
            If i < seq.BaseStartIndex Then
                ' Held copies are marked inexact, and that flag carries through to the HUD's
                ' IsExact.
                If GhostHoldAtRange Then
                    pt = seq.StartPoint
                    pt.Time = baseRows(i).TimeUtc
                    pt.IsExact = False
                End If
                ret.Add(pt)
                Continue For
            End If

            itmIndex = i - seq.BaseStartIndex

            If itmIndex >= 0 AndAlso itmIndex <= seq.Points.Count - 1 Then
                pt = seq.Points(itmIndex)
                pt.Time = baseRows(i).TimeUtc
                ret.Add(pt)
            Else
                ' Reached only when the sequence holds fewer entries than there are rows from
                ' BaseStartIndex onward.
                If GhostHoldAtRange Then
                    pt = seq.EndPoint
                    pt.Time = baseRows(i).TimeUtc
                    pt.IsExact = False
                End If
                ret.Add(pt)
            End If

        Next

        CM.DebOut("[GST][BLD][END]" &
                "[Count:" & ret.Count & "]", CM.LVL_DEBUG)

        Return ret

    End Function

    ''' <summary>
    ''' Positions the ghost for one base row by elapsed time: the ghost is where the source track
    ''' was the same number of seconds after ghostStartTime as baseRow is after baseStartTime.
    ''' srcIndex is a cursor shared across calls and advanced here, so rows must be passed in time
    ''' order. Before the base start the start anchor is held, and past the ghost's end the goal
    ''' anchor is held, both only with GhostHoldAtRange. Otherwise the point is an exact source row
    ''' or a blend of two rows that is linear in time. TimeDiffSeconds is then set from where the
    ''' ghost reached the base's distance.
    ''' </summary>
    Private Function BuildGhostPoint(ByVal baseRow As frmMain.T_GPX_LISTITEM,
                             ByVal sourceRows As List(Of frmMain.T_GPX_LISTITEM),
                             ByRef srcIndex As Integer,
                             ByVal range As T_GHOST_RANGE,
                             ByVal baseStartTime As Date,
                             ByVal ghostStartTime As Date,
                             ByVal baseStartDistance As Double,
                             ByVal GhostHoldAtRange As Boolean,
                             Optional ByVal startMode As E_GHOST_START_MODE = E_GHOST_START_MODE.Nearest) As T_GHOST_POINT

        Dim pt As T_GHOST_POINT
        Dim ghostScanStartIdx As Integer
        Dim ghostStartDistance As Double
        Dim ghostEndDistance As Double
        Dim baseElapsed As TimeSpan
        Dim ghostEndTime As Date
        Dim segEnd As TimeSpan
        Dim baseElapsedSec As Double
        Dim baseMoved As Double
        Dim targetDistance As Double
        Dim segStart As TimeSpan
        Dim segNext As TimeSpan
        Dim segTotal As Double
        Dim k As Integer
        Dim p1 As frmMain.T_GPX_LISTITEM
        Dim p2 As frmMain.T_GPX_LISTITEM
        Dim r As Double
        Dim dist1 As Double
        Dim dist2 As Double
        Dim hitSec As Double
        Dim segFound As Boolean
        Dim resolved As Boolean

        pt = CreateInvalidGhostPoint(baseRow)

        If sourceRows Is Nothing Then Return pt
        If sourceRows.Count <= 0 Then Return pt
        If Not range.IsValid Then Return pt
        ' A Date compared with Nothing is compared with Date.MinValue, so these checks reject
        ' unset times.
        If baseRow.TimeUtc = Nothing Then Return pt
        If baseStartTime = Nothing Then Return pt
        If ghostStartTime = Nothing Then Return pt

        ' RawStart scans the source from row 0 instead of from the range start.
        ghostScanStartIdx = range.GhostStartIndex
        If startMode = E_GHOST_START_MODE.RawStart Then
            ghostScanStartIdx = 0
        End If

        ghostStartDistance = GetGhostStartDistance(sourceRows, range, startMode)
        ghostEndDistance = GetGhostEndDistance(sourceRows, range)
        baseElapsed = baseRow.TimeUtc - baseStartTime

        ghostEndTime = GetGhostEndTime(sourceRows, range)
        If ghostEndTime = Nothing Then Return pt

        ' segEnd is the ghost's total range duration; it bounds elapsed time for the hold and for
        ' the remaining-time values.
        segEnd = ghostEndTime - ghostStartTime
        baseElapsedSec = baseElapsed.TotalSeconds
        ' targetDistance is the ghost-track distance equal to the base's progress: with the base
        ' 500 m past its start and the ghost starting at 1200 m it is 1700 m. It is used only for
        ' TimeDiffSeconds.
        baseMoved = Math.Max(0, baseRow.Distance - baseStartDistance)
        targetDistance = ghostStartDistance + baseMoved

        ' The base row is earlier than the base start: hold the start anchor, or return the
        ' invalid point. TimeDiffSeconds is fixed at 0 here, and the distance search below is not
        ' reached.
        If baseElapsed.Ticks < 0 Then
            If GhostHoldAtRange Then
                pt = CreateStartAnchorGhostPoint(baseRow,
                                         sourceRows,
                                         range,
                                         startMode)
                pt.RemainDistance = Math.Max(0, ghostEndDistance - pt.Distance)
                pt.ElapsedSeconds = 0.0
                pt.RemainSeconds = Math.Max(0, segEnd.TotalSeconds - pt.ElapsedSeconds)
                pt.TimeDiffSeconds = 0.0
                CM.DebOut("[GST][PT ][STA][HLD]" &
            "[Time:" & baseRow.TimeUtc.ToString("yyyy-MM-dd HH:mm:ss.fffffff") & "]" &
            "[Src:" & ghostScanStartIdx & "]" &
            "[R:" & range.GhostStartRatio.ToString("F6") & "]", CM.LVL_DEBUG)
            End If
            Return pt
        End If

        resolved = False

        ' Past the ghost's total duration, the goal anchor is held. baseElapsedSec is capped at
        ' segEnd, so the time difference below is measured against the ghost's finish time.
        If baseElapsed > segEnd Then
            If Not GhostHoldAtRange Then Return pt

            pt = CreateEndAnchorGhostPoint(baseRow,
                                   sourceRows,
                                   range)
            pt.RemainDistance = Math.Max(0, ghostEndDistance - pt.Distance)
            pt.ElapsedSeconds = Math.Max(0, segEnd.TotalSeconds)
            pt.RemainSeconds = Math.Max(0, segEnd.TotalSeconds - pt.ElapsedSeconds)

            baseElapsedSec = segEnd.TotalSeconds
            CM.DebOut("[GST][PT ][END][HLD]" &
        "[Time:" & baseRow.TimeUtc.ToString("yyyy-MM-dd HH:mm:ss.fffffff") & "]" &
        "[Src:" & range.GhostEndIndex & "]" &
        "[R:" & range.GhostEndRatio.ToString("F6") & "]", CM.LVL_DEBUG)
            resolved = True
        End If

        If Not resolved Then

            ' Keep the cursor inside the range, then advance it while the next row is strictly
            ' earlier than the base elapsed time. Afterwards the next row, if any, is at or after
            ' that time.
            If srcIndex < ghostScanStartIdx Then
                srcIndex = ghostScanStartIdx
            End If

            If srcIndex > range.GhostEndIndex Then
                srcIndex = range.GhostEndIndex
            End If

            Do While srcIndex + 1 <= range.GhostEndIndex
                If Not (sourceRows(srcIndex + 1).TimeUtc - ghostStartTime < baseElapsed) Then Exit Do
                srcIndex += 1
            Loop

            If srcIndex >= ghostScanStartIdx AndAlso srcIndex <= range.GhostEndIndex Then
                segStart = sourceRows(srcIndex).TimeUtc - ghostStartTime
                ' An exact timestamp match copies that source row. The heading points toward the
                ' following row, or is empty at the range end.
                If segStart = baseElapsed Then
                    FillGhostPointFromSource(pt, sourceRows(srcIndex), srcIndex)
                    pt.Time = baseRow.TimeUtc
                    pt.RemainDistance = Math.Max(0, ghostEndDistance - pt.Distance)
                    pt.ElapsedSeconds = Math.Max(0, segStart.TotalSeconds)
                    pt.RemainSeconds = Math.Max(0, segEnd.TotalSeconds - pt.ElapsedSeconds)
                    If srcIndex < range.GhostEndIndex Then
                        pt.HeadLabel = BuildHeadLabelFromPoints(
                    sourceRows(srcIndex).Latitude,
                    sourceRows(srcIndex).Longitude,
                    sourceRows(srcIndex + 1).Latitude,
                    sourceRows(srcIndex + 1).Longitude)
                    Else
                        pt.HeadLabel = String.Empty
                    End If
                    resolved = True
                End If
            End If
        End If

        ' The loop stops when the next row equals the elapsed time, so an exact match there is
        ' taken by stepping the cursor onto it.
        If Not resolved AndAlso srcIndex + 1 <= range.GhostEndIndex Then
            segStart = sourceRows(srcIndex + 1).TimeUtc - ghostStartTime
            If segStart = baseElapsed Then
                srcIndex += 1
                FillGhostPointFromSource(pt, sourceRows(srcIndex), srcIndex)
                pt.Time = baseRow.TimeUtc
                pt.RemainDistance = Math.Max(0, ghostEndDistance - pt.Distance)
                pt.ElapsedSeconds = Math.Max(0, segStart.TotalSeconds)
                pt.RemainSeconds = Math.Max(0, segEnd.TotalSeconds - pt.ElapsedSeconds)
                If srcIndex < range.GhostEndIndex Then
                    pt.HeadLabel = BuildHeadLabelFromPoints(
                       sourceRows(srcIndex).Latitude,
                       sourceRows(srcIndex).Longitude,
                       sourceRows(srcIndex + 1).Latitude,
                       sourceRows(srcIndex + 1).Longitude)
                Else
                    pt.HeadLabel = String.Empty
                End If
                resolved = True
            End If
        End If

        If Not resolved Then
            ' An elapsed time equal to the full duration within 1e-7 s is the goal itself, so the
            ' goal anchor is used, which includes GhostEndRatio.
            If Math.Abs(baseElapsed.TotalSeconds - segEnd.TotalSeconds) < 0.0000001 Then
                pt = CreateEndAnchorGhostPoint(baseRow,
                                       sourceRows,
                                       range)
                pt.RemainDistance = Math.Max(0, ghostEndDistance - pt.Distance)
                pt.ElapsedSeconds = Math.Max(0, segEnd.TotalSeconds)
                pt.RemainSeconds = Math.Max(0, segEnd.TotalSeconds - pt.ElapsedSeconds)
            Else
                ' The last stretch runs from source row GhostEndIndex to the fractional goal
                ' point, GhostEndRatio of the way to the next row, and is timed from that row to
                ' segEnd. Example: an end ratio of 0.5 with 60% of the stretch's time gone puts
                ' the point 0.3 of the way along the full source segment, which is what
                ' SourceRatio records.
                If srcIndex = range.GhostEndIndex _
           AndAlso range.GhostEndRatio > 0 _
           AndAlso range.GhostEndIndex < sourceRows.Count - 1 Then

                    p1 = sourceRows(srcIndex)
                    p2 = sourceRows(srcIndex + 1)
                    segStart = p1.TimeUtc - ghostStartTime
                    If segStart <= baseElapsed AndAlso baseElapsed <= segEnd Then
                        Dim endLat As Double = LerpDouble(p1.Latitude, p2.Latitude, range.GhostEndRatio)
                        Dim endLon As Double = LerpDouble(p1.Longitude, p2.Longitude, range.GhostEndRatio)
                        Dim endElev As Double = LerpDouble(p1.Elevation, p2.Elevation, range.GhostEndRatio)
                        Dim endSpeed As Double = LerpDouble(p1.Speed, p2.Speed, range.GhostEndRatio)
                        Dim endDist As Double = LerpDouble(p1.Distance, p2.Distance, range.GhostEndRatio)
                        Dim totalDt As Double = (segEnd - segStart).TotalSeconds
                        Dim elapsedDt As Double = (baseElapsed - segStart).TotalSeconds

                        ' A stretch with no duration cannot be timed.
                        If totalDt <= 0 Then Return pt

                        Dim ratio As Double = elapsedDt / totalDt

                        If ratio < 0 Then ratio = 0
                        If ratio > 1 Then ratio = 1

                        Dim elapsedSec As Double = segStart.TotalSeconds + (segEnd.TotalSeconds - segStart.TotalSeconds) * ratio

                        pt.Time = baseRow.TimeUtc
                        pt.Latitude = LerpDouble(p1.Latitude, endLat, ratio)
                        pt.Longitude = LerpDouble(p1.Longitude, endLon, ratio)
                        pt.Elevation = LerpDouble(p1.Elevation, endElev, ratio)
                        pt.Speed = LerpDouble(p1.Speed, endSpeed, ratio)
                        pt.Distance = LerpDouble(p1.Distance, endDist, ratio)
                        pt.RemainDistance = Math.Max(0, ghostEndDistance - pt.Distance)
                        pt.ElapsedSeconds = Math.Max(0, elapsedSec)
                        pt.RemainSeconds = Math.Max(0, segEnd.TotalSeconds - pt.ElapsedSeconds)
                        pt.HeadLabel = GpxFileIO.DegreesTo16Wind(
                            CursorPinManager.BearingDegrees(
                                p1.Latitude,
                                p1.Longitude,
                                endLat,
                                endLon))
                        pt.IsValid = True
                        pt.IsExact = False
                        pt.SourceIndexA = srcIndex
                        pt.SourceIndexB = srcIndex + 1
                        pt.SourceRatio = range.GhostEndRatio * ratio
                        resolved = True
                    End If
                End If

                ' General case: blend the two rows around the cursor linearly by time. Rows that
                ' share a timestamp, or an elapsed time outside this pair, give an invalid point.
                If Not resolved Then

                    If srcIndex + 1 > range.GhostEndIndex Then
                        Return pt
                    End If

                    p1 = sourceRows(srcIndex)
                    p2 = sourceRows(srcIndex + 1)

                    If p1.TimeUtc = p2.TimeUtc Then
                        CM.DebOut("[GHOST][WARN][SAME-TIME]" &
                          "[A:" & srcIndex & "]" &
                          "[B:" & (srcIndex + 1) & "]" &
                          "[T:" & p1.TimeUtc.ToString("yyyy-MM-dd HH:mm:ss.fffffff") & "]", CM.LVL_DEBUG)
                        Return pt
                    End If

                    segStart = p1.TimeUtc - ghostStartTime
                    segNext = p2.TimeUtc - ghostStartTime

                    If segStart > baseElapsed OrElse baseElapsed > segNext Then
                        Return pt
                    End If

                    segTotal = (segNext - segStart).TotalSeconds
                    If segTotal <= 0 Then Return pt

                    ' Example: rows at 20 s and 30 s after the ghost start with a base elapsed
                    ' time of 24 s give r = 0.4; distances of 100 m and 150 m then give 120 m.
                    r = (baseElapsed - segStart).TotalSeconds / segTotal

                    Dim elapsedSec2 As Double = segStart.TotalSeconds + (segNext - segStart).TotalSeconds * r

                    pt.Time = baseRow.TimeUtc
                    pt.Latitude = LerpDouble(p1.Latitude, p2.Latitude, r)
                    pt.Longitude = LerpDouble(p1.Longitude, p2.Longitude, r)
                    pt.Elevation = LerpDouble(p1.Elevation, p2.Elevation, r)
                    pt.Speed = LerpDouble(p1.Speed, p2.Speed, r)
                    pt.Distance = LerpDouble(p1.Distance, p2.Distance, r)
                    pt.RemainDistance = Math.Max(0, ghostEndDistance - pt.Distance)

                    pt.ElapsedSeconds = Math.Max(0, elapsedSec2)

                    pt.RemainSeconds = Math.Max(0, segEnd.TotalSeconds - pt.ElapsedSeconds)

                    pt.HeadLabel = GpxFileIO.DegreesTo16Wind(
                        CursorPinManager.BearingDegrees(
                            p1.Latitude,
                            p1.Longitude,
                            p2.Latitude,
                            p2.Longitude))
                    pt.IsValid = True
                    pt.IsExact = False
                    pt.SourceIndexA = srcIndex
                    pt.SourceIndexB = srcIndex + 1
                    pt.SourceRatio = r
                End If
            End If
        End If

        ' Time difference at equal distance: find when the ghost reached targetDistance and
        ' subtract the base's elapsed time. If the base covered 500 m in 100 s and the ghost
        ' reached the same 500 m at 110 s, TimeDiffSeconds is +10, meaning the base is ahead.
        If Not pt.IsValid Then Return pt

        segFound = False
        ' Segments are scanned in order from the scan start. The scan stops at the first segment
        ' that starts beyond the target.
        For k = ghostScanStartIdx To range.GhostEndIndex - 1

            p1 = sourceRows(k)
            p2 = sourceRows(k + 1)

            dist1 = p1.Distance
            dist2 = p2.Distance

            If targetDistance < dist1 Then Exit For

            If targetDistance <= dist2 Then
                ' A segment with no distance gain has no position to interpolate, so its start
                ' time is used.
                If dist2 <= dist1 Then
                    hitSec = (p1.TimeUtc - ghostStartTime).TotalSeconds
                Else
                    r = (targetDistance - dist1) / (dist2 - dist1)
                    If r < 0 Then r = 0
                    If r > 1 Then r = 1
                    hitSec = (p1.TimeUtc - ghostStartTime).TotalSeconds + ((p2.TimeUtc - ghostStartTime).TotalSeconds - (p1.TimeUtc - ghostStartTime).TotalSeconds) * r
                End If
                pt.TimeDiffSeconds = hitSec - baseElapsedSec
                segFound = True
                Exit For
            End If
        Next

        ' Not found among whole segments: try the partial stretch from GhostEndIndex to the
        ' fractional goal, timed up to segEnd.
        If segFound = False _
           AndAlso range.GhostEndRatio > 0 _
           AndAlso range.GhostEndIndex < sourceRows.Count - 1 Then
            p1 = sourceRows(range.GhostEndIndex)
            p2 = sourceRows(range.GhostEndIndex + 1)
            dist1 = p1.Distance
            dist2 = LerpDouble(p1.Distance, p2.Distance, range.GhostEndRatio)
            If targetDistance >= dist1 AndAlso targetDistance <= dist2 Then
                If dist2 <= dist1 Then
                    hitSec = (p1.TimeUtc - ghostStartTime).TotalSeconds
                Else
                    r = (targetDistance - dist1) / (dist2 - dist1)
                    If r < 0 Then r = 0
                    If r > 1 Then r = 1
                    hitSec = (p1.TimeUtc - ghostStartTime).TotalSeconds + ((segEnd.TotalSeconds - (p1.TimeUtc - ghostStartTime).TotalSeconds) * r)
                End If
                pt.TimeDiffSeconds = hitSec - baseElapsedSec
                segFound = True
            End If
        End If

        ' Still not found: a target at or before the scan start gives minus the base elapsed time,
        ' a target at or past the goal gives the ghost's finish time minus the base elapsed time,
        ' and anything else gives 0.
        If segFound = False Then
            If targetDistance <= sourceRows(ghostScanStartIdx).Distance Then
                pt.TimeDiffSeconds = -baseElapsedSec
            ElseIf targetDistance >= ghostEndDistance Then
                pt.TimeDiffSeconds = segEnd.TotalSeconds - baseElapsedSec
            Else
                pt.TimeDiffSeconds = 0
            End If
        End If

        Return pt

    End Function

    ''' <summary>
    ''' Builds the ghost points from BaseStartIndex to the last base row. The first entry is the
    ''' start anchor with the full duration still to go. Each later row is placed by BuildGhostPoint
    ''' with one shared source cursor and holding turned on, so rows past the ghost's duration show
    ''' the goal anchor. Any invalid point aborts the build with SequenceBuildFailed.
    ''' </summary>
    Private Function BuildGhostSequence(ByVal baseRows As List(Of frmMain.T_GPX_LISTITEM),
                                ByVal sourceRows As List(Of frmMain.T_GPX_LISTITEM),
                                ByVal range As T_GHOST_RANGE,
                                ByVal startMode As E_GHOST_START_MODE) As T_GHOST_SEQUENCE

        Dim seq As New T_GHOST_SEQUENCE
        Dim pt As T_GHOST_POINT
        Dim firstPt As T_GHOST_POINT
        Dim lastPt As T_GHOST_POINT
        Dim eps As GhostManagerModule.T_GHOST_ENDPOINTS
        Dim firstStartTime As Date
        Dim elapsedSec As Double
        Dim lastEndTime As Date
        Dim lastEndDistance As Double
        Dim baseIndex As Integer
        Dim beforeGoalSrcIdx As Integer
        Dim afterGoalSrcIdx As Integer
        Dim stageName As String
        Dim pointList As New List(Of T_GHOST_POINT)
        seq.IsValid = False
        seq.ErrorCode = E_GHOST_BUILD_ERROR.SequenceBuildFailed
        seq.ErrorMessageUi = GetGhostBuildErrorMessage(seq.ErrorCode)
        seq.AfterGoalRawStartIndex = -1

        If baseRows Is Nothing Then
            seq.ErrorCode = E_GHOST_BUILD_ERROR.BaseDataEmpty
            seq.ErrorMessageUi = GetGhostBuildErrorMessage(seq.ErrorCode)
            Return seq
        End If

        If sourceRows Is Nothing Then
            seq.ErrorCode = E_GHOST_BUILD_ERROR.GhostDataEmpty
            seq.ErrorMessageUi = GetGhostBuildErrorMessage(seq.ErrorCode)
            Return seq
        End If

        If baseRows.Count <= 0 Then
            seq.ErrorCode = E_GHOST_BUILD_ERROR.BaseDataEmpty
            seq.ErrorMessageUi = GetGhostBuildErrorMessage(seq.ErrorCode)
            Return seq
        End If

        If sourceRows.Count <= 0 Then
            seq.ErrorCode = E_GHOST_BUILD_ERROR.GhostDataEmpty
            seq.ErrorMessageUi = GetGhostBuildErrorMessage(seq.ErrorCode)
            Return seq
        End If

        ' The endpoints are resolved first, but the start time is checked before their validity,
        ' so a bad start time is reported as StartPointInvalid whatever error the endpoints hold.
        eps = ResolveGhostEndpoints(baseRows, sourceRows, range, startMode)

        firstStartTime = GetGhostStartTime(sourceRows, range, startMode)
        If firstStartTime = Nothing Then
            seq.ErrorCode = E_GHOST_BUILD_ERROR.StartPointInvalid
            seq.ErrorMessageUi = GetGhostBuildErrorMessage(seq.ErrorCode)
            Return seq
        End If

        If eps.IsValid = False Then
            seq.ErrorCode = eps.ErrorCode
            seq.ErrorMessageUi = eps.ErrorMessageUi
            Return seq
        End If

        lastEndTime = GetGhostEndTime(sourceRows, range)

        If lastEndTime = Nothing Then
            seq.ErrorCode = E_GHOST_BUILD_ERROR.EndPointInvalid
            seq.ErrorMessageUi = GetGhostBuildErrorMessage(seq.ErrorCode)
            Return seq
        End If

        ' Total ghost duration in seconds; a goal earlier than the start is rejected.
        elapsedSec = (lastEndTime - firstStartTime).TotalSeconds

        If elapsedSec < 0 Then
            seq.ErrorCode = E_GHOST_BUILD_ERROR.SequenceBuildFailed
            seq.ErrorMessageUi = GetGhostBuildErrorMessage(seq.ErrorCode)
            Return seq
        End If

        lastEndDistance = GetGhostEndDistance(sourceRows, range)

        ' The start anchor has zero elapsed time, the full duration still to go, and no time
        ' difference.
        firstPt = eps.StartPoint
        firstPt.RemainDistance = Math.Max(0, lastEndDistance - firstPt.Distance)
        firstPt.ElapsedSeconds = 0.0
        firstPt.RemainSeconds = Math.Max(0, elapsedSec)
        firstPt.TimeDiffSeconds = 0.0
        eps.StartPoint = firstPt

        ' The goal anchor is kept as EndPoint with zero remaining values; the point placed at the
        ' goal row itself comes from BuildGhostPoint below.
        lastPt = eps.EndPoint
        lastPt.RemainDistance = 0.0
        lastPt.ElapsedSeconds = Math.Max(0, elapsedSec)
        lastPt.RemainSeconds = 0.0
        lastPt.TimeDiffSeconds = 0.0
        eps.EndPoint = lastPt

        pointList.Add(firstPt)

        ' The shared cursor never begins before the range start, except in RawStart mode,
        ' which scans from source row 0.
        beforeGoalSrcIdx = eps.StartAIndex
        If beforeGoalSrcIdx < range.GhostStartIndex Then
            beforeGoalSrcIdx = range.GhostStartIndex
        End If
        If startMode = E_GHOST_START_MODE.RawStart Then
            beforeGoalSrcIdx = 0
        End If

        stageName = "Building Ghost Sequence"
        ProgressHub.PROGRESS_BEGIN(stageName, False, "MAP", False)

        ' Rows strictly between start and goal come first; the goal row follows in its own call,
        ' then the rows after it.
        For baseIndex = eps.BaseStartIndex + 1 To eps.BaseEndIndex - 1

            pt = BuildGhostPoint(
        baseRows(baseIndex),
        sourceRows,
        beforeGoalSrcIdx,
        range,
        baseRows(eps.BaseStartIndex).TimeUtc,
        firstStartTime,
        baseRows(eps.BaseStartIndex).Distance,
        True,
        startMode)

            If Not pt.IsValid Then
                seq.ErrorCode = E_GHOST_BUILD_ERROR.SequenceBuildFailed
                seq.ErrorMessageUi = GetGhostBuildErrorMessage(seq.ErrorCode)
                Return seq
            End If

            pointList.Add(pt)

            ' The cursor is raised to the point's source row and never lowered.
            If pt.SourceIndexA >= beforeGoalSrcIdx Then
                beforeGoalSrcIdx = pt.SourceIndexA
            End If

            ProgressHub.PROGRESS_UPDATEEX(baseIndex, eps.BaseEndIndex - 1, stageName, 5, False, "MAP", False, 100)
        Next

        ProgressHub.PROGRESS_END(stageName, False, "MAP", False)

        pt = BuildGhostPoint(
baseRows(eps.BaseEndIndex),
sourceRows,
beforeGoalSrcIdx,
range,
baseRows(eps.BaseStartIndex).TimeUtc,
firstStartTime,
baseRows(eps.BaseStartIndex).Distance,
True,
startMode)

        If Not pt.IsValid Then
            seq.ErrorCode = E_GHOST_BUILD_ERROR.SequenceBuildFailed
            seq.ErrorMessageUi = GetGhostBuildErrorMessage(seq.ErrorCode)
            Return seq
        End If

        pointList.Add(pt)

        If pt.SourceIndexA >= beforeGoalSrcIdx Then
            beforeGoalSrcIdx = pt.SourceIndexA
        End If

        ' Source row just after the goal segment, clamped into the source list and stored as
        ' AfterGoalRawStartIndex.
        afterGoalSrcIdx = eps.EndBIndex
        If afterGoalSrcIdx < 0 Then afterGoalSrcIdx = 0
        If afterGoalSrcIdx > sourceRows.Count - 1 Then afterGoalSrcIdx = sourceRows.Count - 1
        seq.AfterGoalRawStartIndex = afterGoalSrcIdx

        ' Rows after the goal keep the same timing; once their elapsed time passes the ghost's
        ' duration, BuildGhostPoint returns the held goal anchor.
        For baseIndex = eps.BaseEndIndex + 1 To baseRows.Count - 1

            pt = BuildGhostPoint(
        baseRows(baseIndex),
        sourceRows,
        beforeGoalSrcIdx,
        range,
        baseRows(eps.BaseStartIndex).TimeUtc,
        firstStartTime,
        baseRows(eps.BaseStartIndex).Distance,
        True,
        startMode)

            If Not pt.IsValid Then
                seq.ErrorCode = E_GHOST_BUILD_ERROR.SequenceBuildFailed
                seq.ErrorMessageUi = GetGhostBuildErrorMessage(seq.ErrorCode)
                Return seq
            End If

            pointList.Add(pt)

            If pt.SourceIndexA >= beforeGoalSrcIdx Then
                beforeGoalSrcIdx = pt.SourceIndexA
            End If
        Next

        seq.IsValid = True
        seq.ErrorCode = E_GHOST_BUILD_ERROR.None
        seq.ErrorMessageUi = ""
        seq.BaseStartIndex = eps.BaseStartIndex
        seq.BaseEndIndex = eps.BaseEndIndex
        seq.StartPoint = firstPt
        seq.EndPoint = lastPt
        seq.Points = pointList

        Return seq

    End Function
    ''' <summary>
    ''' Checks the inputs and builds both anchors for the range. Base indices are taken from range
    ''' without bounds checks, so they must fit baseRows.
    ''' </summary>
    Private Function ResolveGhostEndpoints(ByVal baseRows As List(Of frmMain.T_GPX_LISTITEM),
                                   ByVal sourceRows As List(Of frmMain.T_GPX_LISTITEM),
                                   ByVal range As T_GHOST_RANGE,
                                   ByVal startMode As E_GHOST_START_MODE) As GhostManagerModule.T_GHOST_ENDPOINTS

        Dim eps As GhostManagerModule.T_GHOST_ENDPOINTS

        eps.IsValid = False
        eps.ErrorCode = GhostManagerModule.E_GHOST_BUILD_ERROR.SequenceBuildFailed
        eps.ErrorMessageUi = GhostManagerModule.GetGhostBuildErrorMessage(eps.ErrorCode)

        If baseRows Is Nothing OrElse baseRows.Count <= 0 Then
            eps.ErrorCode = GhostManagerModule.E_GHOST_BUILD_ERROR.BaseDataEmpty
            eps.ErrorMessageUi = GhostManagerModule.GetGhostBuildErrorMessage(eps.ErrorCode)
            Return eps
        End If

        If sourceRows Is Nothing OrElse sourceRows.Count <= 0 Then
            eps.ErrorCode = GhostManagerModule.E_GHOST_BUILD_ERROR.GhostDataEmpty
            eps.ErrorMessageUi = GhostManagerModule.GetGhostBuildErrorMessage(eps.ErrorCode)
            Return eps
        End If

        If range.IsValid = False Then Return eps

        eps.BaseStartIndex = range.BaseStartIndex
        eps.BaseEndIndex = range.BaseEndIndex

        eps.StartAIndex = range.GhostStartIndex
        ' The B indices clamp to the last row, so a range ending on the final source row gives
        ' EndBIndex equal to EndAIndex.
        eps.StartBIndex = Math.Min(range.GhostStartIndex + 1, sourceRows.Count - 1)

        eps.EndAIndex = range.GhostEndIndex
        eps.EndBIndex = Math.Min(range.GhostEndIndex + 1, sourceRows.Count - 1)

        eps.StartPoint = CreateStartAnchorGhostPoint(baseRows(range.BaseStartIndex), sourceRows, range, startMode)
        If eps.StartPoint.IsValid = False Then
            eps.ErrorCode = GhostManagerModule.E_GHOST_BUILD_ERROR.StartPointInvalid
            eps.ErrorMessageUi = GhostManagerModule.GetGhostBuildErrorMessage(eps.ErrorCode)
            Return eps
        End If

        eps.EndPoint = CreateEndAnchorGhostPoint(baseRows(range.BaseEndIndex), sourceRows, range)
        If eps.EndPoint.IsValid = False Then
            eps.ErrorCode = GhostManagerModule.E_GHOST_BUILD_ERROR.EndPointInvalid
            eps.ErrorMessageUi = GhostManagerModule.GetGhostBuildErrorMessage(eps.ErrorCode)
            Return eps
        End If

        eps.IsValid = True
        eps.ErrorCode = GhostManagerModule.E_GHOST_BUILD_ERROR.None
        eps.ErrorMessageUi = ""

        Return eps

    End Function

    ''' <summary>
    ''' Places a ghost point for a base row by elapsed time between srcIndex and srcEndIndex, using
    ''' CreatePointOnGhostSegment for speed-based motion inside a segment. srcIndex is advanced by
    ''' reference, like BuildGhostPoint's cursor. A base row at or before its start row, or an
    ''' elapsed time beyond the last source pair, yields an invalid point.
    ''' </summary>
    Private Function BuildGhostPointForBaseRow(ByVal baseRow As frmMain.T_GPX_LISTITEM,
                                       ByVal baseStartRow As frmMain.T_GPX_LISTITEM,
                                       ByVal sourceRows As List(Of frmMain.T_GPX_LISTITEM),
                                       ByRef srcIndex As Integer,
                                       ByVal srcEndIndex As Integer,
                                       ByVal ghostStartTime As Date) As T_GHOST_POINT

        Dim pt As T_GHOST_POINT
        Dim baseElapsedSec As Double
        Dim aIdx As Integer
        Dim bIdx As Integer
        Dim elapsedA As Double
        Dim elapsedB As Double

        pt = CreateInvalidGhostPoint(baseRow)

        If sourceRows Is Nothing Then Return pt
        If sourceRows.Count <= 0 Then Return pt

        If srcIndex < 0 Then srcIndex = 0
        If srcEndIndex > sourceRows.Count - 1 Then srcEndIndex = sourceRows.Count - 1
        If srcIndex > srcEndIndex Then Return pt

        If ghostStartTime = Nothing Then Return pt

        baseElapsedSec = (baseRow.TimeUtc - baseStartRow.TimeUtc).TotalSeconds
        If baseElapsedSec <= 0 Then Return pt

        Do While srcIndex + 1 <= srcEndIndex
            elapsedA = (sourceRows(srcIndex).TimeUtc - ghostStartTime).TotalSeconds
            elapsedB = (sourceRows(srcIndex + 1).TimeUtc - ghostStartTime).TotalSeconds

            If elapsedA <= baseElapsedSec AndAlso baseElapsedSec <= elapsedB Then
                Exit Do
            End If

            If elapsedB < baseElapsedSec Then
                srcIndex += 1
            Else
                Exit Do
            End If
        Loop

        If srcIndex + 1 > srcEndIndex Then Return pt

        aIdx = srcIndex
        bIdx = srcIndex + 1

        elapsedA = (sourceRows(aIdx).TimeUtc - ghostStartTime).TotalSeconds
        elapsedB = (sourceRows(bIdx).TimeUtc - ghostStartTime).TotalSeconds

        ' On or before the pair's start time, or on or after its end, the row itself is copied,
        ' with a heading toward its neighbour.
        If baseElapsedSec <= elapsedA Then
            FillGhostPointFromSource(pt, sourceRows(aIdx), aIdx)
            pt.Time = baseRow.TimeUtc
            pt.HeadLabel = BuildHeadLabelForInterval(sourceRows, aIdx, srcEndIndex)
            Return pt
        End If

        If baseElapsedSec >= elapsedB Then
            FillGhostPointFromSource(pt, sourceRows(bIdx), bIdx)
            pt.Time = baseRow.TimeUtc
            pt.HeadLabel = BuildHeadLabelForInterval(sourceRows, bIdx, srcEndIndex)
            Return pt
        End If

        Return CreatePointOnGhostSegment(baseRow.TimeUtc, sourceRows(aIdx), sourceRows(bIdx), aIdx, bIdx, elapsedA, elapsedB, baseElapsedSec)

    End Function


    ''' <summary>
    ''' Places a point inside one source segment, assuming speed changes at a constant rate between
    ''' the two rows. Speeds are km/h and are divided by 3.6 to give m/s; the distance moved is vA*t
    ''' + 0.5*a*t*t, and its share of the segment's distance positions the point. Example: 18 and 36
    ''' km/h over 10 s (5 and 10 m/s, a = 0.5) give 24 m after 4 s, which on a 75 m segment is ratio
    ''' 0.32.
    ''' </summary>
    Private Function CreatePointOnGhostSegment(ByVal baseTime As Date,
                                       ByVal rowA As frmMain.T_GPX_LISTITEM,
                                       ByVal rowB As frmMain.T_GPX_LISTITEM,
                                       ByVal aIndex As Integer,
                                       ByVal bIndex As Integer,
                                       ByVal elapsedA As Double,
                                       ByVal elapsedB As Double,
                                       ByVal baseElapsedSec As Double) As T_GHOST_POINT

        Dim pt As T_GHOST_POINT
        Dim totalDt As Double
        Dim elapsedDt As Double

        Dim vA As Double
        Dim vB As Double
        Dim accel As Double
        Dim distRatio As Double
        Dim moved As Double
        Dim segDist As Double

        pt.Time = baseTime
        pt.IsValid = False
        pt.IsExact = False
        pt.SourceIndexA = aIndex
        pt.SourceIndexB = bIndex
        pt.SourceRatio = 0

        totalDt = elapsedB - elapsedA
        ' A zero or negative duration, or an elapsed time at or before the start, copies row A; at
        ' or past the end, row B is copied. All three cases are marked inexact.
        If totalDt <= 0 Then
            FillGhostPointFromSource(pt, rowA, aIndex)
            pt.Time = baseTime
            pt.IsExact = False
            Return pt
        End If

        elapsedDt = baseElapsedSec - elapsedA
        If elapsedDt <= 0 Then
            FillGhostPointFromSource(pt, rowA, aIndex)
            pt.Time = baseTime
            pt.IsExact = False
            Return pt
        End If

        If elapsedDt >= totalDt Then
            FillGhostPointFromSource(pt, rowB, bIndex)
            pt.Time = baseTime
            pt.IsExact = False
            Return pt
        End If

        vA = rowA.Speed / 3.6
        vB = rowB.Speed / 3.6
        accel = (vB - vA) / totalDt

        moved = (vA * elapsedDt) + (0.5 * accel * elapsedDt * elapsedDt)

        segDist = rowB.Distance - rowA.Distance

        ' Without a distance gain, the time ratio is used instead.
        If segDist <= 0 Then
            distRatio = elapsedDt / totalDt
        Else
            distRatio = moved / segDist
        End If

        If distRatio < 0 Then distRatio = 0
        If distRatio > 1 Then distRatio = 1

        pt.Latitude = LerpDouble(rowA.Latitude, rowB.Latitude, distRatio)
        pt.Longitude = LerpDouble(rowA.Longitude, rowB.Longitude, distRatio)
        pt.Elevation = LerpDouble(rowA.Elevation, rowB.Elevation, distRatio)
        ' Speed follows time rather than distance, matching the constant-acceleration model.
        pt.Speed = LerpDouble(rowA.Speed, rowB.Speed, elapsedDt / totalDt)
        ' Distance is row A's plus the modelled movement, capped to the segment length.
        pt.Distance = rowA.Distance + Math.Max(0, Math.Min(moved, Math.Max(0, segDist)))
        pt.HeadLabel = GpxFileIO.DegreesTo16Wind(
            CursorPinManager.BearingDegrees(
                rowA.Latitude, rowA.Longitude, rowB.Latitude, rowB.Longitude))
        pt.IsValid = True
        pt.IsExact = False
        pt.SourceRatio = elapsedDt / totalDt

        Return pt

    End Function

    ''' <summary>
    ''' Heading label at a source row: toward the next row while srcIndex is before srcEndIndex,
    ''' otherwise from the previous row, and empty for a lone first row.
    ''' </summary>
    Private Function BuildHeadLabelForInterval(ByVal sourceRows As List(Of frmMain.T_GPX_LISTITEM),
                                       ByVal srcIndex As Integer,
                                       ByVal srcEndIndex As Integer) As String

        If sourceRows Is Nothing Then Return String.Empty

        If srcIndex < 0 OrElse srcIndex > sourceRows.Count - 1 Then
            Return String.Empty
        End If

        If srcIndex < srcEndIndex Then
            Return BuildHeadLabelFromPoints(
        sourceRows(srcIndex).Latitude,
        sourceRows(srcIndex).Longitude,
        sourceRows(srcIndex + 1).Latitude,
        sourceRows(srcIndex + 1).Longitude)
        End If

        If srcIndex > 0 Then
            Return BuildHeadLabelFromPoints(
        sourceRows(srcIndex - 1).Latitude,
        sourceRows(srcIndex - 1).Longitude,
        sourceRows(srcIndex).Latitude,
        sourceRows(srcIndex).Longitude)
        End If

        Return String.Empty

    End Function

    ''' <summary>
    ''' Starting value for every builder: zeros, an empty heading, source indices -1, and the base
    ''' row's time, so even a failed point carries a usable timestamp.
    ''' </summary>
    Private Function CreateInvalidGhostPoint(ByVal baseRow As frmMain.T_GPX_LISTITEM) As T_GHOST_POINT

        Dim pt As New T_GHOST_POINT

        pt.Time = baseRow.TimeUtc
        pt.Latitude = 0.0
        pt.Longitude = 0.0
        pt.Elevation = 0.0
        pt.Speed = 0.0
        pt.Distance = 0.0
        pt.HeadLabel = ""
        pt.IsValid = False
        pt.IsExact = False
        pt.SourceIndexA = -1
        pt.SourceIndexB = -1
        pt.SourceRatio = 0.0

        Return pt

    End Function

    ''' <summary>
    ''' Copies one source row into dst as an exact sample, with A and B both set to srcIndex and the
    ''' heading cleared. Time becomes the source time, so callers re-stamp it with the base time.
    ''' </summary>
    Private Sub FillGhostPointFromSource(ByRef dst As T_GHOST_POINT,
                                 ByVal src As frmMain.T_GPX_LISTITEM,
                                 ByVal srcIndex As Integer)

        dst.Time = src.TimeUtc
        dst.Latitude = src.Latitude
        dst.Longitude = src.Longitude
        dst.Elevation = src.Elevation
        dst.Speed = src.Speed
        dst.Distance = src.Distance
        dst.HeadLabel = ""
        dst.IsValid = True
        dst.IsExact = True
        dst.SourceIndexA = srcIndex
        dst.SourceIndexB = srcIndex
        dst.SourceRatio = 0.0

    End Sub

    ''' <summary>
    ''' A point fixed on one source row, with the base row's time and marked inexact. The heading
    ''' uses headIndex: toward the next row while before GhostEndIndex, otherwise from the previous
    ''' row while after GhostStartIndex.
    ''' </summary>
    Private Function CreateFixedGhostPoint(ByVal baseRow As frmMain.T_GPX_LISTITEM,
                                   ByVal sourceRows As List(Of frmMain.T_GPX_LISTITEM),
                                   ByVal srcIndex As Integer,
                                   ByVal headIndex As Integer,
                                   ByVal range As T_GHOST_RANGE) As T_GHOST_POINT

        Dim pt As T_GHOST_POINT

        pt = CreateInvalidGhostPoint(baseRow)

        If sourceRows Is Nothing Then Return pt
        If sourceRows.Count <= 0 Then Return pt
        If srcIndex < 0 Then Return pt
        If srcIndex > sourceRows.Count - 1 Then Return pt

        FillGhostPointFromSource(pt, sourceRows(srcIndex), srcIndex)
        pt.Time = baseRow.TimeUtc
        pt.IsExact = False

        If headIndex < range.GhostEndIndex Then
            pt.HeadLabel = BuildHeadLabelFromPoints(
               sourceRows(headIndex).Latitude,
               sourceRows(headIndex).Longitude,
               sourceRows(headIndex + 1).Latitude,
               sourceRows(headIndex + 1).Longitude)
        ElseIf headIndex > range.GhostStartIndex Then
            pt.HeadLabel = BuildHeadLabelFromPoints(
               sourceRows(headIndex - 1).Latitude,
               sourceRows(headIndex - 1).Longitude,
               sourceRows(headIndex).Latitude,
               sourceRows(headIndex).Longitude)
        End If

        Return pt

    End Function

    ''' <summary>
    ''' Finds the segment of rows between fromIndex and toIndex that is closest to targetRow, and
    ''' the foot of the perpendicular on it. Each segment is projected to flat metres around the
    ''' mean latitude of the three points, and the nearest point is found by clamped projection. On
    ''' a tie the earlier segment is kept.
    ''' </summary>
    Private Function FindNearestPointOnRows(ByVal targetRow As frmMain.T_GPX_LISTITEM,
                                    ByVal rows As List(Of frmMain.T_GPX_LISTITEM),
                                    ByVal fromIndex As Integer,
                                    ByVal toIndex As Integer,
                                    ByVal tag As String) As T_GHOST_LINE_HIT

        Dim ret As New T_GHOST_LINE_HIT
        ret.IsHit = False
        ret.IndexA = -1
        ret.IndexB = -1
        ret.Ratio = 0
        ret.DistanceM = 0

        Dim i As Integer
        Dim seg1 As frmMain.T_GPX_LISTITEM
        Dim seg2 As frmMain.T_GPX_LISTITEM

        If rows Is Nothing Then Return ret
        If rows.Count <= 0 Then Return ret

        If fromIndex < 0 Then fromIndex = 0
        If toIndex > rows.Count - 1 Then toIndex = rows.Count - 1
        If fromIndex > toIndex Then Return ret

        ' A single row has no segment, so that row is the answer, and its distance is taken with
        ' GeoDistance.
        If fromIndex = toIndex Then
            ret.IsHit = True
            ret.IndexA = fromIndex
            ret.IndexB = fromIndex
            ret.Ratio = 0
            ret.DistanceM = GeoDistance.GetDistanceMeters(
               targetRow.Latitude,
               targetRow.Longitude,
               rows(fromIndex).Latitude,
               rows(fromIndex).Longitude)

            CM.DebOut("[GST][HIT][" & tag & "][NEA]" &
                      "[A:" & ret.IndexA & "]" &
                      "[B:" & ret.IndexB & "]" &
                      "[R:" & ret.Ratio.ToString("F6") & "]" &
                      "[D:" & ret.DistanceM.ToString("F2") & "]", CM.LVL_DEBUG)

            Return ret
        End If

        Dim minDist As Double = Double.MaxValue
        For i = fromIndex To toIndex - 1

            seg1 = rows(i)
            seg2 = rows(i + 1)

            Dim latC As Double = (targetRow.Latitude + seg1.Latitude + seg2.Latitude) / 3.0
            Dim mPerLat As Double = 111320.0
            ' A degree of longitude shrinks with the cosine of latitude: at 60 degrees it is about
            ' 55660 m, against 111320 m for a degree of latitude.
            Dim mPerLon As Double = 111320.0 * Math.Cos(latC * Math.PI / 180.0)

            Dim rowX As Double = targetRow.Longitude * mPerLon
            Dim rowY As Double = targetRow.Latitude * mPerLat

            Dim seg1X As Double = seg1.Longitude * mPerLon
            Dim seg1Y As Double = seg1.Latitude * mPerLat

            Dim seg2X As Double = seg2.Longitude * mPerLon
            Dim seg2Y As Double = seg2.Latitude * mPerLat

            Dim ratio As Double = ProjectRatioOnSegment(seg1X, seg1Y, seg2X, seg2Y, rowX, rowY)

            Dim segX As Double = seg1X + (seg2X - seg1X) * ratio
            Dim segY As Double = seg1Y + (seg2Y - seg1Y) * ratio

            Dim dx As Double = rowX - segX
            Dim dy As Double = rowY - segY

            Dim distM As Double = Math.Sqrt((dx * dx) + (dy * dy))

            If distM < minDist Then
                minDist = distM
                ret.IsHit = True
                ret.IndexA = i
                ret.IndexB = i + 1
                ret.Ratio = ratio
                ret.DistanceM = distM
            End If

        Next

        If ret.IsHit Then
            CM.DebOut("[GST][HIT][" & tag & "][NEA]" &
                      "[A:" & ret.IndexA & "]" &
                      "[B:" & ret.IndexB & "]" &
                      "[R:" & ret.Ratio.ToString("F6") & "]" &
                      "[D:" & ret.DistanceM.ToString("F2") & "]", CM.LVL_DEBUG)
        End If

        Return ret

    End Function

    ''' <summary>
    ''' Resolves only the base range from one line, using its first crossing and the next one. Ghost
    ''' indices stay -1.
    ''' </summary>
    Public Function ResolveBaseRangeOneLine(ByVal baseRows As List(Of frmMain.T_GPX_LISTITEM),
                                    ByVal line As T_GHOST_LINE) As T_GHOST_RANGE

        Dim ret As New T_GHOST_RANGE
        Dim startHit As Integer
        Dim goalHit As Integer

        ret = CreateInvalidGhostRange()

        If baseRows Is Nothing Then Return ret
        If baseRows.Count < 2 Then Return ret
        If Not line.IsValid Then Return ret

        startHit = GhostManagerModule.FindFirstCrossIndex(baseRows, line)
        If startHit < 0 Then Return ret

        goalHit = GhostManagerModule.FindNextCrossIndex(baseRows, line, startHit)
        If goalHit < 0 Then Return ret

        ' Unlike ResolveBaseRangeByLine, this requires two distinct crossings of the line.
        If startHit >= goalHit Then Return ret

        ret.BaseStartIndex = startHit
        ret.BaseEndIndex = goalHit

        ret.GhostStartIndex = -1
        ret.GhostStartRatio = 0

        ret.GhostEndIndex = -1
        ret.GhostEndRatio = 0

        ret.IsValid = True

        CM.DebOut("[GST][RNG][BAS][STA]" &
      "[IDX:" & ret.BaseStartIndex & "]", CM.LVL_DEBUG)

        CM.DebOut("[GST][RNG][BAS][GOL]" &
      "[IDX:" & ret.BaseEndIndex & "]", CM.LVL_DEBUG)

        CM.DebOut("[GST][RNG][SUM]" &
      "[BAS:" & ret.BaseStartIndex & "-" & ret.BaseEndIndex & "]" &
      "[OK ]", CM.LVL_DEBUG)

        Return ret

    End Function

    ''' <summary>
    ''' Resolves the base range from optional start and goal lines. A missing start line means row
    ''' 0, and a missing goal line means the last row. Each line is tried first as a true crossing
    ''' and then with toleranceM as a near-miss allowance; the goal search begins at the start row.
    ''' The tolerance pass accepts the first segment within the distance, not the closest one.
    ''' </summary>
    Public Function ResolveBaseRangeByLine(ByVal baseRows As List(Of frmMain.T_GPX_LISTITEM),
                                   ByVal startLine As T_GHOST_LINE,
                                   ByVal goalLine As T_GHOST_LINE,
                                   ByVal toleranceM As Double) As T_GHOST_RANGE

        Dim ret As New T_GHOST_RANGE
        Dim hasStart As Boolean
        Dim hasGoal As Boolean
        Dim baseScanStartIdx As Integer
        Dim startHit As GhostManagerModule.T_GHOST_LINE_HIT
        Dim goalHit As GhostManagerModule.T_GHOST_LINE_HIT

        hasStart = startLine.IsValid
        hasGoal = goalLine.IsValid
        baseScanStartIdx = 0

        ret.BaseStartIndex = -1
        ret.BaseEndIndex = -1
        ret.GhostStartIndex = -1
        ret.GhostStartRatio = 0
        ret.GhostEndIndex = -1
        ret.GhostEndRatio = 0
        ret.IsValid = False

        If baseRows Is Nothing Then Return ret
        If baseRows.Count <= 0 Then Return ret
        If hasStart = False AndAlso hasGoal = False Then Return ret

        If toleranceM < 0 Then toleranceM = 0

        CM.DebOut("[GST][RNG][LIN][STA]" &
      "[" & startLine.Lat1.ToString("F7") & "," & startLine.Lon1.ToString("F7") & "]-" &
      "[" & startLine.Lat2.ToString("F7") & "," & startLine.Lon2.ToString("F7") & "]", CM.LVL_DEBUG)

        CM.DebOut("[GST][RNG][LIN][GOL]" &
      "[" & goalLine.Lat1.ToString("F7") & "," & goalLine.Lon1.ToString("F7") & "]-" &
      "[" & goalLine.Lat2.ToString("F7") & "," & goalLine.Lon2.ToString("F7") & "]", CM.LVL_DEBUG)

        CM.DebOut("[GST][RNG][TOL][M:" & toleranceM.ToString("F2") & "]", CM.LVL_DEBUG)

        ret.BaseStartIndex = 0
        ret.BaseEndIndex = baseRows.Count - 1

        If hasStart Then

            ' Tag values only label the debug log.
            startHit = GhostManagerModule.FindFirstGhostLineCrossing(
        baseRows, startLine, 0, 0.0, "HDB")
            If Not startHit.IsHit Then
                startHit = GhostManagerModule.FindFirstGhostLineCrossing(
                baseRows, startLine, 0, toleranceM, "STA")
            End If

            If Not startHit.IsHit Then
                CM.DebOut("[GST][RNG][BAS][STA][NG ]", CM.LVL_DEBUG)
                Return ret
            End If

            ret.BaseStartIndex = startHit.IndexB
            baseScanStartIdx = ret.BaseStartIndex
        End If

        If hasGoal Then

            goalHit = GhostManagerModule.FindFirstGhostLineCrossing(
        baseRows, goalLine, baseScanStartIdx, 0.0, "HDB")
            If Not goalHit.IsHit Then
                goalHit = GhostManagerModule.FindFirstGhostLineCrossing(
                 baseRows, goalLine, baseScanStartIdx, toleranceM, "GOL")
            End If

            If Not goalHit.IsHit Then
                CM.DebOut("[GST][RNG][BAS][GOL][NG ]", CM.LVL_DEBUG)
                Return ret
            End If

            ret.BaseEndIndex = goalHit.IndexB
        End If

        If ret.BaseStartIndex < 0 Then
            ret.BaseStartIndex = 0
        End If

        If ret.BaseEndIndex < 0 Then
            ret.BaseEndIndex = baseRows.Count - 1
        End If

        If ret.BaseStartIndex > ret.BaseEndIndex Then Return ret

        ret.IsValid = True

        If hasStart Then
            CM.DebOut("[GST][RNG][BAS][STA]" &
          "[A:" & startHit.IndexA & "]" &
          "[B:" & startHit.IndexB & "]" &
          "[IDX:" & ret.BaseStartIndex & "]", CM.LVL_DEBUG)
        Else
            CM.DebOut("[GST][RNG][BAS][STA][IDX:" & ret.BaseStartIndex & "]", CM.LVL_DEBUG)
        End If

        If hasGoal Then
            CM.DebOut("[GST][RNG][BAS][GOL]" &
          "[A:" & goalHit.IndexA & "]" &
          "[B:" & goalHit.IndexB & "]" &
          "[IDX:" & ret.BaseEndIndex & "]", CM.LVL_DEBUG)
        Else
            CM.DebOut("[GST][RNG][BAS][GOL][IDX:" & ret.BaseEndIndex & "]", CM.LVL_DEBUG)
        End If

        CM.DebOut("[GST][RNG][SUM]" &
      "[BAS:" & ret.BaseStartIndex & "-" & ret.BaseEndIndex & "]" &
      "[OK ]", CM.LVL_DEBUG)

        Return ret

    End Function

    ''' <summary>
    ''' Resolves both ranges. The base side works as in ResolveBaseRangeByLine. On the ghost side, a
    ''' goal-line crossing, if found, only limits the search window. The ghost start and goal are
    ''' the points on the ghost track nearest to the base start and base goal rows, with fractional
    ''' ratios. NormalizeGhostRangeBoundary then folds ratios of 1 onto the next row.
    ''' </summary>
    Public Function ResolveGhostRangeByLine(ByVal baseRows As List(Of frmMain.T_GPX_LISTITEM),
                                    ByVal sourceRows As List(Of frmMain.T_GPX_LISTITEM),
                                    ByVal startLine As T_GHOST_LINE,
                                    ByVal goalLine As T_GHOST_LINE,
                                    ByVal toleranceM As Double) As T_GHOST_RANGE

        Dim ret As New T_GHOST_RANGE
        Dim hasStart As Boolean
        Dim hasGoal As Boolean
        Dim baseScanStartIdx As Integer
        Dim ghostScanStartIdx As Integer
        Dim baseStartHit As GhostManagerModule.T_GHOST_LINE_HIT
        Dim baseGoalHit As GhostManagerModule.T_GHOST_LINE_HIT
        Dim ghostStartHit As GhostManagerModule.T_GHOST_LINE_HIT
        Dim ghostGoalHit As GhostManagerModule.T_GHOST_LINE_HIT
        Dim ghostGoalScanLastIdx As Integer
        hasStart = startLine.IsValid
        hasGoal = goalLine.IsValid
        baseScanStartIdx = 0
        ghostScanStartIdx = 0

        ret.BaseStartIndex = -1
        ret.BaseEndIndex = -1
        ret.GhostStartIndex = -1
        ret.GhostStartRatio = 0
        ret.GhostEndIndex = -1
        ret.GhostEndRatio = 0
        ret.IsValid = False

        If baseRows Is Nothing Then Return ret
        If sourceRows Is Nothing Then Return ret
        If baseRows.Count <= 0 Then Return ret
        If sourceRows.Count <= 0 Then Return ret

        If toleranceM < 0 Then toleranceM = 0

        CM.DebOut("[GST][RNG][LIN][STA]" &
      "[" & startLine.Lat1.ToString("F7") & "," & startLine.Lon1.ToString("F7") & "]-" &
      "[" & startLine.Lat2.ToString("F7") & "," & startLine.Lon2.ToString("F7") & "]", CM.LVL_DEBUG)

        CM.DebOut("[GST][RNG][LIN][GOL]" &
      "[" & goalLine.Lat1.ToString("F7") & "," & goalLine.Lon1.ToString("F7") & "]-" &
      "[" & goalLine.Lat2.ToString("F7") & "," & goalLine.Lon2.ToString("F7") & "]", CM.LVL_DEBUG)

        CM.DebOut("[GST][RNG][TOL][M:" & toleranceM.ToString("F2") & "]", CM.LVL_DEBUG)

        ret.BaseStartIndex = 0
        ret.BaseEndIndex = baseRows.Count - 1
        ret.GhostStartIndex = 0
        ret.GhostStartRatio = 0
        ret.GhostEndIndex = sourceRows.Count - 1
        ret.GhostEndRatio = 0

        If hasStart Then

            baseStartHit = GhostManagerModule.FindFirstGhostLineCrossing(
        baseRows, startLine, 0, 0.0, "HDB")
            If Not baseStartHit.IsHit Then
                baseStartHit = GhostManagerModule.FindFirstGhostLineCrossing(
                baseRows, startLine, 0, toleranceM, "STA")
            End If

            If Not baseStartHit.IsHit Then
                CM.DebOut("[GST][RNG][BAS][STA][NG ]", CM.LVL_DEBUG)
                Return ret
            End If

            ret.BaseStartIndex = baseStartHit.IndexB
            baseScanStartIdx = ret.BaseStartIndex
        End If

        If hasGoal Then

            baseGoalHit = GhostManagerModule.FindFirstGhostLineCrossing(
        baseRows, goalLine, baseScanStartIdx, 0.0, "HDB")
            If Not baseGoalHit.IsHit Then
                baseGoalHit = GhostManagerModule.FindFirstGhostLineCrossing(
                baseRows, goalLine, baseScanStartIdx, toleranceM, "GOL")
            End If

            If Not baseGoalHit.IsHit Then
                CM.DebOut("[GST][RNG][BAS][GOL][NG ]", CM.LVL_DEBUG)
                Return ret
            End If

            ret.BaseEndIndex = baseGoalHit.IndexB
        End If

        ' The default search window is the whole ghost track.
        ghostGoalScanLastIdx = sourceRows.Count - 1

        If hasGoal Then
            ghostGoalHit = GhostManagerModule.FindFirstGhostLineCrossing(
            sourceRows, goalLine, 0, 0.0, "HDG")
            If Not ghostGoalHit.IsHit Then
                ghostGoalHit = GhostManagerModule.FindFirstGhostLineCrossing(
                sourceRows, goalLine, 0, toleranceM, "GOL")
            End If

            ' Without a ghost goal crossing, the start and goal searches cover the full ghost
            ' track.
            If ghostGoalHit.IsHit Then
                ghostGoalScanLastIdx = ghostGoalHit.IndexB
            Else
                CM.DebOut("[GST][HIT][GOL][NEA][USE:FULLRANGE]", CM.LVL_DEBUG)
            End If
        End If

        If hasStart Then

            ' This is a nearest-point search, not a crossing test: the ghost start is the spot on
            ' the ghost track closest to the base start row, within rows 0 to the window end.
            ghostStartHit = GhostManagerModule.FindNearestPointOnRows(
            baseRows(ret.BaseStartIndex),
            sourceRows,
            0,
            ghostGoalScanLastIdx,
            "HDG")

            If Not ghostStartHit.IsHit Then
                CM.DebOut("[GST][RNG][SRC][STA][NG ]", CM.LVL_DEBUG)
                Return ret
            End If

            ret.GhostStartIndex = ghostStartHit.IndexA
            ret.GhostStartRatio = ghostStartHit.Ratio
            ghostScanStartIdx = ret.GhostStartIndex
        End If

        If hasGoal Then

            ' The goal is searched from the ghost start onward, so it cannot fall before it.
            ghostGoalHit = GhostManagerModule.FindNearestPointOnRows(
            baseRows(ret.BaseEndIndex),
            sourceRows,
            ghostScanStartIdx,
            ghostGoalScanLastIdx,
            "HDG")

            If Not ghostGoalHit.IsHit Then
                CM.DebOut("[GST][RNG][SRC][GOL][NG ]", CM.LVL_DEBUG)
                Return ret
            End If

            ret.GhostEndIndex = ghostGoalHit.IndexA
            ret.GhostEndRatio = ghostGoalHit.Ratio
        End If

        ' Ratios of 1 are folded onto the next row before the order checks.
        NormalizeGhostRangeBoundary(ret.GhostStartIndex, ret.GhostStartRatio, sourceRows.Count)
        NormalizeGhostRangeBoundary(ret.GhostEndIndex, ret.GhostEndRatio, sourceRows.Count)

        If ret.BaseStartIndex < 0 Then
            ret.BaseStartIndex = 0
        End If

        If ret.GhostStartIndex < 0 Then
            ret.GhostStartIndex = 0
        End If

        If ret.BaseEndIndex < 0 Then
            ret.BaseEndIndex = baseRows.Count - 1
        End If

        If ret.GhostEndIndex < 0 Then
            ret.GhostEndIndex = sourceRows.Count - 1
        End If

        If ret.BaseStartIndex > ret.BaseEndIndex Then Return ret
        If ret.GhostStartIndex > ret.GhostEndIndex Then Return ret

        ret.IsValid = True

        If hasStart Then
            CM.DebOut("[GST][RNG][BAS][STA]" &
              "[A:" & baseStartHit.IndexA & "]" &
              "[B:" & baseStartHit.IndexB & "]" &
              "[IDX:" & ret.BaseStartIndex & "]", CM.LVL_DEBUG)
            CM.DebOut("[GST][RNG][SRC][STA]" &
              "[A:" & ghostStartHit.IndexA & "]" &
              "[B:" & ghostStartHit.IndexB & "]" &
              "[IDX:" & ret.GhostStartIndex & "]" &
              "[R:" & ret.GhostStartRatio.ToString("F6") & "]", CM.LVL_DEBUG)
        Else
            CM.DebOut("[GST][RNG][BAS][STA][IDX:" & ret.BaseStartIndex & "]", CM.LVL_DEBUG)
            CM.DebOut("[GST][RNG][SRC][STA][IDX:" & ret.GhostStartIndex & "]", CM.LVL_DEBUG)
        End If

        If hasGoal Then
            CM.DebOut("[GST][RNG][BAS][GOL]" &
              "[A:" & baseGoalHit.IndexA & "]" &
              "[B:" & baseGoalHit.IndexB & "]" &
              "[IDX:" & ret.BaseEndIndex & "]", CM.LVL_DEBUG)
            CM.DebOut("[GST][RNG][SRC][GOL]" &
              "[A:" & ghostGoalHit.IndexA & "]" &
              "[B:" & ghostGoalHit.IndexB & "]" &
              "[IDX:" & ret.GhostEndIndex & "]" &
              "[R:" & ret.GhostEndRatio.ToString("F6") & "]", CM.LVL_DEBUG)
        Else
            CM.DebOut("[GST][RNG][BAS][GOL][IDX:" & ret.BaseEndIndex & "]", CM.LVL_DEBUG)
            CM.DebOut("[GST][RNG][SRC][GOL][IDX:" & ret.GhostEndIndex & "]", CM.LVL_DEBUG)
        End If

        CM.DebOut("[GST][RNG][SUM]" &
      "[BAS:" & ret.BaseStartIndex & "-" & ret.BaseEndIndex & "]" &
      "[SRC:" & ret.GhostStartIndex & "-" & ret.GhostEndIndex & "]" &
      "[OK ]", CM.LVL_DEBUG)

        Return ret

    End Function

    ''' <summary>
    ''' Scans segments from fromIndex for the first one that meets line. A true intersection returns
    ''' at once with distance 0. Otherwise, when toleranceM is above 0, the first segment whose
    ''' closest approach is within it is accepted. With tolerance 0 only true crossings count. The
    ''' closest miss is tracked for the log only.
    ''' </summary>
    Private Function FindFirstGhostLineCrossing(ByVal rows As List(Of frmMain.T_GPX_LISTITEM),
                                        ByVal line As T_GHOST_LINE,
                                        ByVal fromIndex As Integer,
                                        ByVal toleranceM As Double,
                                        ByVal tag As String) As T_GHOST_LINE_HIT

        Dim ret As New T_GHOST_LINE_HIT
        Dim i As Integer
        Dim seg1 As frmMain.T_GPX_LISTITEM
        Dim seg2 As frmMain.T_GPX_LISTITEM
        Dim ratio As Double
        Dim distM As Double
        Dim minDist As Double = Double.MaxValue
        Dim minIndexA As Integer = -1
        Dim minIndexB As Integer = -1
        Dim minRatio As Double = 0.0

        ret.IsHit = False
        ret.IndexA = -1
        ret.IndexB = -1
        ret.Ratio = 0
        ret.DistanceM = Double.MaxValue

        If rows Is Nothing Then Return ret
        If rows.Count < 2 Then Return ret
        If Not line.IsValid Then Return ret

        If fromIndex < 0 Then fromIndex = 0
        ' fromIndex is clamped so that at least the last segment is examined.
        If fromIndex > rows.Count - 2 Then fromIndex = rows.Count - 2

        If toleranceM < 0 Then toleranceM = 0

        For i = fromIndex To rows.Count - 2

            seg1 = rows(i)
            seg2 = rows(i + 1)

            ratio = 0.0
            distM = 0.0

            If IntersectGhostLineSegment(seg1, seg2, line, ratio) Then
                ret.IsHit = True
                ret.IndexA = i
                ret.IndexB = i + 1
                ret.Ratio = ratio
                ret.DistanceM = 0.0

                CM.DebOut("[GST][HIT][" & tag & "][XOK]" &
                      "[A:" & ret.IndexA & "]" &
                      "[B:" & ret.IndexB & "]" &
                      "[R:" & ret.Ratio.ToString("F6") & "]", CM.LVL_DEBUG)
                Return ret
            End If

            distM = DistanceSegmentToSegmentM(
            seg1,
            seg2,
            line,
            ratio)

            If distM < minDist Then
                minDist = distM
                minIndexA = i
                minIndexB = i + 1
                minRatio = ratio
            End If

            If toleranceM > 0 AndAlso distM <= toleranceM Then
                ret.IsHit = True
                ret.IndexA = i
                ret.IndexB = i + 1
                ret.Ratio = ratio
                ret.DistanceM = distM

                CM.DebOut("[GST][HIT][" & tag & "][NEA]" &
                          "[A:" & ret.IndexA & "]" &
                          "[B:" & ret.IndexB & "]" &
                          "[R:" & ret.Ratio.ToString("F6") & "]" &
                          "[D:" & ret.DistanceM.ToString("F2") & "]", CM.LVL_DEBUG)
                Return ret
            End If
        Next

        CM.DebOut("[GST][HIT][" & tag & "][MIS]" &
      "[T:" & toleranceM.ToString("F2") & "]" &
      "[MIN:" & minDist.ToString("F2") & "]" &
      "[A:" & minIndexA & "]" &
      "[B:" & minIndexB & "]" &
      "[R:" & minRatio.ToString("F6") & "]", CM.LVL_DEBUG)

        Return ret

    End Function

    ''' <summary>
    ''' Tests whether track segment a-b meets line after projecting all four points to flat metres
    ''' around their mean latitude. ratio returns the position t along a-b. Both t and u (the
    ''' position along the line) are accepted within 1e-6 of 0..1, so touching at an endpoint
    ''' counts.
    ''' </summary>
    Private Function IntersectGhostLineSegment(ByVal a As frmMain.T_GPX_LISTITEM,
                                       ByVal b As frmMain.T_GPX_LISTITEM,
                                       ByVal line As T_GHOST_LINE,
                                       ByRef ratio As Double) As Boolean

        Dim latC As Double
        Dim mPerLat As Double
        Dim mPerLon As Double

        Dim ax As Double
        Dim ay As Double
        Dim bx As Double
        Dim by As Double
        Dim c1x As Double
        Dim c1y As Double
        Dim c2x As Double
        Dim c2y As Double

        Dim rx As Double
        Dim ry As Double
        Dim sx As Double
        Dim sy As Double

        Dim cross As Double
        Dim oax As Double
        Dim oay As Double
        Dim t As Double
        Dim u As Double

        latC = (a.Latitude + b.Latitude + line.Lat1 + line.Lat2) / 4.0
        mPerLat = 111320.0
        mPerLon = 111320.0 * Math.Cos(latC * Math.PI / 180.0)

        ax = a.Longitude * mPerLon
        ay = a.Latitude * mPerLat
        bx = b.Longitude * mPerLon
        by = b.Latitude * mPerLat
        c1x = line.Lon1 * mPerLon
        c1y = line.Lat1 * mPerLat
        c2x = line.Lon2 * mPerLon
        c2y = line.Lat2 * mPerLat

        rx = bx - ax
        ry = by - ay
        sx = c2x - c1x
        sy = c2y - c1y

        cross = Cross2D(rx, ry, sx, sy)
        oax = c1x - ax
        oay = c1y - ay

        ' Parallel segments meet only if they are collinear and overlapping, which is checked by
        ' testing each endpoint against the other segment.
        If Math.Abs(cross) <= 0.000001 Then

            If PointOnSegmentM(ax, ay, c1x, c1y, c2x, c2y, 0.000001) Then
                ratio = 0
                Return True
            End If

            If PointOnSegmentM(bx, by, c1x, c1y, c2x, c2y, 0.000001) Then
                ratio = 1
                Return True
            End If

            If PointOnSegmentM(c1x, c1y, ax, ay, bx, by, 0.000001) Then
                ratio = ProjectRatioOnSegment(ax, ay, bx, by, c1x, c1y)
                Return True
            End If

            If PointOnSegmentM(c2x, c2y, ax, ay, bx, by, 0.000001) Then
                ratio = ProjectRatioOnSegment(ax, ay, bx, by, c2x, c2y)
                Return True
            End If

            Return False

        End If

        ' t along a-b and u along the line come from cross products with the offset between the
        ' start points. Example: a-b from (0,0) to (10,0) and a line from (4,-2) to (4,2) give t =
        ' 0.4 and u = 0.5.
        t = Cross2D(oax, oay, sx, sy) / cross
        u = Cross2D(oax, oay, rx, ry) / cross

        ratio = t

        Return -0.000001 <= t AndAlso t <= 1.000001 AndAlso -0.000001 <= u AndAlso u <= 1.000001

    End Function

    ''' <summary>
    ''' Closest approach between track segment a-b and line when they do not cross: the smallest of
    ''' the four endpoint-to-segment distances. ratio gives where on a-b that nearest spot lies,
    ''' clamped to 0..1.
    ''' </summary>
    Private Function DistanceSegmentToSegmentM(ByVal a As frmMain.T_GPX_LISTITEM,
                                     ByVal b As frmMain.T_GPX_LISTITEM,
                                     ByVal line As T_GHOST_LINE,
                                     ByRef ratio As Double) As Double

        Dim latC As Double
        Dim mPerLat As Double
        Dim mPerLon As Double
        Dim ax As Double
        Dim ay As Double
        Dim bx As Double
        Dim by As Double
        Dim c1x As Double
        Dim c1y As Double
        Dim c2x As Double
        Dim c2y As Double
        Dim d1 As Double
        Dim d2 As Double
        Dim d3 As Double
        Dim d4 As Double
        Dim bestDistM As Double

        latC = (a.Latitude + b.Latitude + line.Lat1 + line.Lat2) / 4.0
        mPerLat = 111320.0
        mPerLon = 111320.0 * Math.Cos(latC * Math.PI / 180.0)

        ax = a.Longitude * mPerLon
        ay = a.Latitude * mPerLat
        bx = b.Longitude * mPerLon
        by = b.Latitude * mPerLat
        c1x = line.Lon1 * mPerLon
        c1y = line.Lat1 * mPerLat
        c2x = line.Lon2 * mPerLon
        c2y = line.Lat2 * mPerLat

        d1 = DistancePointToSegmentM(ax, ay, c1x, c1y, c2x, c2y)
        d2 = DistancePointToSegmentM(bx, by, c1x, c1y, c2x, c2y)
        d3 = DistancePointToSegmentM(c1x, c1y, ax, ay, bx, by)
        d4 = DistancePointToSegmentM(c2x, c2y, ax, ay, bx, by)

        bestDistM = d1
        ratio = 0

        If d2 < bestDistM Then
            bestDistM = d2
            ratio = 1
        End If

        If d3 < bestDistM Then
            bestDistM = d3
            ratio = ProjectRatioOnSegment(ax, ay, bx, by, c1x, c1y)
        End If

        If d4 < bestDistM Then
            bestDistM = d4
            ratio = ProjectRatioOnSegment(ax, ay, bx, by, c2x, c2y)
        End If

        If ratio < 0 Then ratio = 0
        If ratio > 1 Then ratio = 1

        Return bestDistM

    End Function

    ''' <summary>
    ''' Distance from P to the nearest point of segment A-B, in the same flat units as the inputs.
    ''' </summary>
    Private Function DistancePointToSegmentM(ByVal px As Double,
                                     ByVal py As Double,
                                     ByVal ax As Double,
                                     ByVal ay As Double,
                                     ByVal bx As Double,
                                     ByVal by As Double) As Double

        Dim ratio As Double
        Dim x As Double
        Dim y As Double

        ratio = ProjectRatioOnSegment(ax, ay, bx, by, px, py)
        x = ax + (bx - ax) * ratio
        y = ay + (by - ay) * ratio

        Return Math.Sqrt(((px - x) * (px - x)) + ((py - y) * (py - y)))

    End Function

    ''' <summary>
    ''' Position of P's projection along A-B, clamped to 0..1; a zero-length segment gives 0.
    ''' Example: A (0,0), B (10,0) and P (4,3) give 0.4.
    ''' </summary>
    Private Function ProjectRatioOnSegment(ByVal ax As Double,
                                   ByVal ay As Double,
                                   ByVal bx As Double,
                                   ByVal by As Double,
                                   ByVal px As Double,
                                   ByVal py As Double) As Double

        Dim dx As Double
        Dim dy As Double
        Dim len2 As Double
        Dim ratio As Double

        dx = bx - ax
        dy = by - ay
        len2 = (dx * dx) + (dy * dy)

        If len2 <= 0 Then Return 0

        ratio = (((px - ax) * dx) + ((py - ay) * dy)) / len2

        If ratio < 0 Then ratio = 0
        If ratio > 1 Then ratio = 1

        Return ratio

    End Function

    ''' <summary>
    ''' P is on A-B when the cross product is within eps of zero, so the points are collinear, and P
    ''' lies inside the segment's bounding box widened by eps.
    ''' </summary>
    Private Function PointOnSegmentM(ByVal px As Double,
                             ByVal py As Double,
                             ByVal ax As Double,
                             ByVal ay As Double,
                             ByVal bx As Double,
                             ByVal by As Double,
                             ByVal eps As Double) As Boolean

        If Math.Abs(Cross2D(px - ax, py - ay, bx - ax, by - ay)) > eps Then Return False
        If px < Math.Min(ax, bx) - eps Then Return False
        If px > Math.Max(ax, bx) + eps Then Return False
        If py < Math.Min(ay, by) - eps Then Return False
        If py > Math.Max(ay, by) + eps Then Return False

        Return True

    End Function

    ''' <summary>
    ''' z component of the 2D cross product; its sign gives the turn direction and it is 0 for
    ''' parallel vectors.
    ''' </summary>
    Private Function Cross2D(ByVal ax As Double,
                     ByVal ay As Double,
                     ByVal bx As Double,
                     ByVal by As Double) As Double

        Return (ax * by) - (ay * bx)

    End Function

    ''' <summary>
    ''' Shallow copy: a new list holding the same row objects.
    ''' </summary>
    Private Function CloneRows(ByVal src As List(Of frmMain.T_GPX_LISTITEM)) As List(Of frmMain.T_GPX_LISTITEM)

        Dim ret As New List(Of frmMain.T_GPX_LISTITEM)
        Dim i As Integer

        If src Is Nothing Then Return ret

        For i = 0 To src.Count - 1
            ret.Add(src(i))
        Next

        Return ret

    End Function

    ''' <summary>
    ''' Ids look like GHOST_0001; the 0000 format pads to four digits and grows past 9999.
    ''' </summary>
    Private Function CreateGhostMarkerId() As String
        _markerSeq += 1
        Return "GHOST_" & _markerSeq.ToString("0000")
    End Function

    Private Function CreateGhostTrackId() As String
        _trackSeq += 1
        Return "GHOST_TRK_" & _trackSeq.ToString("0000")
    End Function

    ''' <summary>
    ''' Polyline of the ghost range: the fractional start point, each source row from
    ''' GhostStartIndex + 1 to GhostEndIndex, and the fractional goal when GhostEndRatio is above 0.
    ''' Example: start 5 with ratio 0.3 and end 12 with ratio 0.6 give 1 + 7 + 1 = 9 points.
    ''' </summary>
    Private Function BuildGhostRoutePoints(ByVal tr As T_GHOST_TRACK) As List(Of PointLatLng)

        Dim ret As New List(Of PointLatLng)

        Dim i As Integer
        Dim lat As Double
        Dim lon As Double
        Dim ratio As Double

        If tr Is Nothing Then Return ret
        If tr.SourceRows Is Nothing Then Return ret
        If tr.SourceRows.Count <= 0 Then Return ret
        If tr.Range.IsValid = False Then Return ret
        If tr.Range.GhostStartIndex < 0 Then Return ret
        If tr.Range.GhostEndIndex > tr.SourceRows.Count - 1 Then Return ret
        If tr.Range.GhostStartIndex > tr.Range.GhostEndIndex Then Return ret

        If tr.Range.GhostStartIndex >= tr.SourceRows.Count - 1 Then
            lat = tr.SourceRows(tr.Range.GhostStartIndex).Latitude
            lon = tr.SourceRows(tr.Range.GhostStartIndex).Longitude
        Else
            lat = LerpDouble(tr.SourceRows(tr.Range.GhostStartIndex).Latitude,
                         tr.SourceRows(tr.Range.GhostStartIndex + 1).Latitude,
                         tr.Range.GhostStartRatio)
            lon = LerpDouble(tr.SourceRows(tr.Range.GhostStartIndex).Longitude,
                         tr.SourceRows(tr.Range.GhostStartIndex + 1).Longitude,
                         tr.Range.GhostStartRatio)
        End If

        ret.Add(New PointLatLng(lat, lon))

        For i = tr.Range.GhostStartIndex + 1 To tr.Range.GhostEndIndex
            ret.Add(New PointLatLng(tr.SourceRows(i).Latitude, tr.SourceRows(i).Longitude))
        Next

        If tr.Range.GhostEndIndex < tr.SourceRows.Count - 1 AndAlso tr.Range.GhostEndRatio > 0 Then
            ratio = tr.Range.GhostEndRatio
            lat = LerpDouble(tr.SourceRows(tr.Range.GhostEndIndex).Latitude,
                         tr.SourceRows(tr.Range.GhostEndIndex + 1).Latitude,
                         ratio)
            lon = LerpDouble(tr.SourceRows(tr.Range.GhostEndIndex).Longitude,
                         tr.SourceRows(tr.Range.GhostEndIndex + 1).Longitude,
                         ratio)
            ret.Add(New PointLatLng(lat, lon))
        End If

        Return ret

    End Function

    ''' <summary>
    ''' Routes are matched by Name, which holds the track id, using ordinal comparison.
    ''' </summary>
    Private Function FindGhostRouteById(ByVal overlay As GMap.NET.WindowsForms.GMapOverlay,
                                ByVal trackId As String) As GMap.NET.WindowsForms.GMapRoute

        Dim i As Integer
        Dim rt As GMap.NET.WindowsForms.GMapRoute

        If overlay Is Nothing Then Return Nothing
        If trackId = "" Then Return Nothing
        If overlay.Routes Is Nothing Then Return Nothing

        For i = 0 To overlay.Routes.Count - 1
            rt = overlay.Routes(i)
            If rt Is Nothing Then Continue For
            If String.Equals(rt.Name, trackId, StringComparison.Ordinal) = True Then Return rt
        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Adds the ghost's route to the overlay once. It returns early if the track is hidden, has no
    ''' id, or already has a route with its id, and it needs at least two points. The stroke is
    ''' black with the alpha taken from frm.tbrGhostPin and the width from frm.nudViewTrackWidth, so
    ''' frm must be set.
    ''' </summary>
    Public Sub EnsureGhostRouteByTrack(ByVal frm As frmMap,
                               ByVal overlay As GMap.NET.WindowsForms.GMapOverlay,
                               ByVal tr As T_GHOST_TRACK)

        Dim pts As List(Of PointLatLng)
        Dim rt As GMap.NET.WindowsForms.GMapRoute

        If overlay Is Nothing Then Exit Sub
        If tr Is Nothing Then Exit Sub
        If tr.TrackId = "" Then Exit Sub
        If tr.Visible = False Then Exit Sub
        If FindGhostRouteById(overlay, tr.TrackId) IsNot Nothing Then Exit Sub

        pts = BuildGhostRoutePoints(tr)
        If pts Is Nothing OrElse pts.Count < 2 Then Exit Sub

        rt = New GMap.NET.WindowsForms.GMapRoute(pts, tr.TrackId)
        rt.Stroke = New Pen(Color.FromArgb(frm.tbrGhostPin.Value, Color.Black), Convert.ToSingle(frm.nudViewTrackWidth.Value))

        overlay.Routes.Add(rt)

        CM.DebOut("[GST][ROU][ADD]" &
      "[TrackId:" & tr.TrackId & "]" &
      "[Name:" & tr.Name & "]" &
      "[Count:" & pts.Count & "]", CM.LVL_DEBUG)

    End Sub

    ''' <summary>
    ''' Removes the route whose name matches trackId, if there is one.
    ''' </summary>
    Public Sub RemoveGhostRouteById(ByVal overlay As GMap.NET.WindowsForms.GMapOverlay,
                            ByVal trackId As String)

        Dim rt As GMap.NET.WindowsForms.GMapRoute

        If overlay Is Nothing Then Exit Sub
        If trackId = "" Then Exit Sub

        rt = FindGhostRouteById(overlay, trackId)
        If rt Is Nothing Then Exit Sub

        overlay.Routes.Remove(rt)

        CM.DebOut("[GST][ROU][DEL]" &
      "[TrackId:" & trackId & "]", CM.LVL_DEBUG)

    End Sub

    ''' <summary>
    ''' Tooltip text: track name, ghost time, speed, elevation, and whether the point is exact or
    ''' interpolated.
    ''' </summary>
    Private Function BuildGhostTip(ByVal tr As T_GHOST_TRACK,
                           ByVal pt As T_GHOST_POINT) As String

        Dim sType As String

        If pt.IsExact Then
            sType = "Exact"
        Else
            sType = "Interpolated"
        End If

        Return "" & tr.Name & Environment.NewLine &
           "Time : " & pt.Time.ToString("yyyy-MM-dd HH:mm:ss.fffffff") & Environment.NewLine &
           "Speed: " & pt.Speed.ToString("F3") & Environment.NewLine &
           "Elev : " & pt.Elevation.ToString("F2") & Environment.NewLine &
           "Type : " & sType

    End Function

    ''' <summary>
    ''' Interpolates on ticks and keeps the Kind of a; ratios at or beyond 0 or 1 return an
    ''' endpoint. Example: 10:00:00 and 10:00:10 with ratio 0.3 give 10:00:03.
    ''' </summary>
    Private Function LerpDate(ByVal a As Date,
                      ByVal b As Date,
                      ByVal ratio As Double) As Date

        Dim t1 As Long
        Dim t2 As Long
        Dim t3 As Long

        If ratio <= 0 Then Return a
        If ratio >= 1 Then Return b

        t1 = a.Ticks
        t2 = b.Ticks
        t3 = CLng(t1 + ((t2 - t1) * ratio))

        Return New Date(t3, a.Kind)

    End Function

    ''' <summary>
    ''' Unclamped, so ratios outside 0..1 extrapolate.
    ''' </summary>
    Private Function LerpDouble(ByVal a As Double,
                        ByVal b As Double,
                        ByVal ratio As Double) As Double

        Return a + ((b - a) * ratio)

    End Function

    ''' <summary>
    ''' Identical points have no bearing, so the label is empty.
    ''' </summary>
    Private Function BuildHeadLabelFromPoints(ByVal lat1 As Double,
                                      ByVal lon1 As Double,
                                      ByVal lat2 As Double,
                                      ByVal lon2 As Double) As String

        If lat1 = lat2 AndAlso lon1 = lon2 Then Return ""

        Return GpxFileIO.DegreesTo16Wind(
           CursorPinManager.BearingDegrees(lat1, lon1, lat2, lon2))

    End Function
    ''' <summary>
    ''' Largest number of extra steps any ghost needs after its base goal to reach its own goal,
    ''' counted over tracks whose base goal index is at or before baseIndex. Incomplete tracks are
    ''' skipped, and no qualifying track gives 0.
    ''' </summary>
    Public Function GetGhostAfterGoalMaxExtra(ByVal baseIndex As Integer) As Integer

        Dim i As Integer
        Dim ret As Integer
        Dim tr As T_GHOST_TRACK
        Dim extra As Integer

        ret = 0
        CM.DebOut("[GAF][MAX][IN ]" &
              "[BaseIdx:" & baseIndex & "]", CM.LVL_DEBUG)

        If baseIndex < 0 Then
            CM.DebOut("[GAF][MAX][NG ][Reason=BaseIndex]", CM.LVL_DEBUG)
            Return 0
        End If

        If _ghostTracks Is Nothing Then
            CM.DebOut("[GAF][MAX][NG ][Reason=NoTracks]", CM.LVL_DEBUG)
            Return 0
        End If

        If _ghostTracks.Count <= 0 Then
            CM.DebOut("[GAF][MAX][NG ][Reason=TrackCount]", CM.LVL_DEBUG)
            Return 0
        End If

        For i = 0 To _ghostTracks.Count - 1

            tr = _ghostTracks(i)

            If tr Is Nothing Then
                CM.DebOut("[GAF][MAX][SKP][Index:" & i & "][Reason=Track]", CM.LVL_DEBUG)
                Continue For
            End If

            If tr.SourceRows Is Nothing Then
                CM.DebOut("[GAF][MAX][SKP][Index:" & i & "][Reason=SourceRows]", CM.LVL_DEBUG)
                Continue For
            End If

            If tr.SourceRows.Count <= 0 Then
                CM.DebOut("[GAF][MAX][SKP][Index:" & i & "][Reason=SourceCount]", CM.LVL_DEBUG)
                Continue For
            End If

            If tr.Points Is Nothing Then
                CM.DebOut("[GAF][MAX][SKP][Index:" & i & "][Reason=Points]", CM.LVL_DEBUG)
                Continue For
            End If

            If tr.Points.Count <= 0 Then
                CM.DebOut("[GAF][MAX][SKP][Index:" & i & "][Reason=PointCount]", CM.LVL_DEBUG)
                Continue For
            End If

            If tr.Range.IsValid = False Then
                CM.DebOut("[GAF][MAX][SKP][Index:" & i & "][Reason=Range]", CM.LVL_DEBUG)
                Continue For
            End If

            If tr.Sequence.IsValid = False Then
                CM.DebOut("[GAF][MAX][SKP][Index:" & i & "][Reason=Sequence]", CM.LVL_DEBUG)
                Continue For
            End If

            If baseIndex < tr.Range.BaseEndIndex Then
                CM.DebOut("[GAF][MAX][SKP][Index:" & i & "][Reason=BeforeEnd]" &
                "[BaseEnd:" & tr.Range.BaseEndIndex & "]", CM.LVL_DEBUG)
                Continue For
            End If

            extra = GetGhostAfterGoalMaxExtraCore(tr)

            CM.DebOut("[GAF][MAX][TRK]" &
                      "[Index:" & i & "]" &
                      "[BaseEnd:" & tr.Range.BaseEndIndex & "]" &
                      "[Extra:" & extra & "]", CM.LVL_DEBUG)

            If extra > ret Then
                ret = extra
            End If

        Next

        CM.DebOut("[GAF][MAX][OUT]" &
      "[Extra:" & ret & "]", CM.LVL_DEBUG)

        Return ret

    End Function

    ''' <summary>
    ''' Ghost point extraStep time steps after the base goal row. It applies only when baseIndex is
    ''' the track's base goal row and extraStep is positive; any other input returns an invalid
    ''' point with the base row's time.
    ''' </summary>
    Public Function BuildGhostPointAfterGoal(ByVal baseRow As frmMain.T_GPX_LISTITEM,
                                     ByVal tr As T_GHOST_TRACK,
                                     ByVal baseIndex As Integer,
                                     ByVal extraStep As Integer) As T_GHOST_POINT

        Dim pt As T_GHOST_POINT
        Dim targetIndex As Integer

        pt = CreateInvalidGhostPoint(baseRow)

        CM.DebOut("[GST][AFT][IN ]" &
              "[BaseIdx:" & baseIndex & "]" &
              "[Extra:" & extraStep & "]", CM.LVL_DEBUG)

        If tr Is Nothing Then
            Return pt
        End If

        If tr.SourceRows Is Nothing Then
            Return pt
        End If

        If tr.SourceRows.Count <= 0 Then
            Return pt
        End If

        If tr.Points Is Nothing Then
            Return pt
        End If

        If tr.Points.Count <= 0 Then
            Return pt
        End If

        If tr.Range.IsValid = False Then
            Return pt
        End If

        If tr.Sequence.IsValid = False Then
            Return pt
        End If

        If extraStep <= 0 Then
            Return pt
        End If

        If baseIndex <> tr.Range.BaseEndIndex Then
            Return pt
        End If

        If baseIndex < 0 Then
            Return pt
        End If

        If baseIndex > tr.Points.Count - 1 Then
            Return pt
        End If

        targetIndex = baseIndex + extraStep
        pt = BuildGhostPointAfterGoalVirtual(
        baseRow,
        tr,
        targetIndex)

        CM.DebOut("[GST][AFT][OUT][VIR]" &
      "[Idx:" & targetIndex & "]" &
      "[SrcA:" & pt.SourceIndexA & "]" &
      "[SrcB:" & pt.SourceIndexB & "]" &
      "[Lat:" & pt.Latitude.ToString("F7") & "]" &
      "[Lon:" & pt.Longitude.ToString("F7") & "]", CM.LVL_DEBUG)

        Return pt

    End Function

    ''' <summary>
    ''' Counts steps after the base goal until the ghost reaches its goal. Valid points after
    ''' BaseEndIndex are counted until one has reached the goal. If even the last point has not, its
    ''' remaining seconds are divided by the step length and rounded up. Example: goal at row 100,
    ''' rows 101 to 120 valid and unreached, and 7.5 s left with 2 s steps give 20 + 4 = 24.
    ''' </summary>
    Private Function GetGhostAfterGoalMaxExtraCore(ByVal tr As T_GHOST_TRACK) As Integer

        Dim i As Integer
        Dim ret As Integer
        Dim pt As T_GHOST_POINT
        Dim stepSec As Double
        Dim extra As Integer

        ret = 0

        If tr Is Nothing Then Return 0
        If tr.Points Is Nothing Then Return 0
        If tr.Points.Count <= 0 Then Return 0
        If tr.Range.IsValid = False Then Return 0
        If tr.Range.BaseEndIndex < 0 Then Return 0
        If tr.Range.BaseEndIndex > tr.Points.Count - 1 Then Return 0

        For i = tr.Range.BaseEndIndex + 1 To tr.Points.Count - 1

            If tr.Points(i).IsValid = False Then
                Exit For
            End If

            ret = i - tr.Range.BaseEndIndex

            If IsGhostGoalReachedPoint(tr.Points(i)) Then
                Return ret
            End If

        Next

        pt = tr.Points(tr.Points.Count - 1)
        If pt.IsValid = False Then Return ret
        If IsGhostGoalReachedPoint(pt) Then Return ret

        stepSec = GetGhostAfterGoalStepSeconds(tr)
        If stepSec <= 0 Then Return ret

        extra = CInt(Math.Ceiling(pt.RemainSeconds / stepSec))

        ret = ret + extra
        Return ret

    End Function

    ''' <summary>
    ''' A point counts as having reached the goal when less than a microsecond of time or a tenth of
    ''' a millimetre of distance is left.
    ''' </summary>
    Private Function IsGhostGoalReachedPoint(ByVal pt As T_GHOST_POINT) As Boolean

        If pt.IsValid = False Then Return False

        If pt.RemainSeconds <= 0.000001 Then Return True

        If pt.RemainDistance <= 0.0001 Then Return True

        Return False

    End Function

    ''' <summary>
    ''' Step length in seconds: the point interval just after the goal row, else the one just before
    ''' it, else the first positive interval in the track, else 1 s.
    ''' </summary>
    Private Function GetGhostAfterGoalStepSeconds(ByVal tr As T_GHOST_TRACK) As Double

        Dim dt As Double
        Dim idx As Integer
        Dim i As Integer

        If tr Is Nothing Then Return 1.0
        If tr.Points Is Nothing Then Return 1.0
        If tr.Points.Count <= 1 Then Return 1.0
        If tr.Range.IsValid = False Then Return 1.0

        idx = tr.Range.BaseEndIndex

        If idx >= 0 AndAlso idx + 1 <= tr.Points.Count - 1 Then
            dt = (tr.Points(idx + 1).Time - tr.Points(idx).Time).TotalSeconds
            If dt > 0 Then Return dt
        End If

        If idx - 1 >= 0 AndAlso idx <= tr.Points.Count - 1 Then
            dt = (tr.Points(idx).Time - tr.Points(idx - 1).Time).TotalSeconds
            If dt > 0 Then Return dt
        End If

        For i = 1 To tr.Points.Count - 1
            dt = (tr.Points(i).Time - tr.Points(i - 1).Time).TotalSeconds
            If dt > 0 Then Return dt
        Next

        Return 1.0

    End Function

    ''' <summary>
    ''' Copies baseRow's position, distance and heading at targetTime with speed 0, so the base is
    ''' treated as stopped at its goal while the ghost clock runs on.
    ''' </summary>
    Private Function CreateAfterGoalVirtualBaseRow(ByVal baseRow As frmMain.T_GPX_LISTITEM,
                                           ByVal targetTime As Date) As frmMain.T_GPX_LISTITEM

        Dim row As New frmMain.T_GPX_LISTITEM

        row.TimeUtc = targetTime
        row.Distance = baseRow.Distance
        row.Latitude = baseRow.Latitude
        row.Longitude = baseRow.Longitude
        row.Elevation = baseRow.Elevation
        row.Speed = 0.0
        row.Heading = baseRow.Heading

        Return row

    End Function

    ''' <summary>
    ''' Builds the point for after-goal step targetIndex - BaseEndIndex. The base clock is the goal
    ''' point's time plus that many steps, and BuildGhostPoint positions the ghost from the track's
    ''' stored start times, with a fresh cursor starting at GhostStartIndex. Example: a 1 s step and
    ''' 3 extra steps put the base clock 3 s after the goal.
    ''' </summary>
    Private Function BuildGhostPointAfterGoalVirtual(ByVal baseRow As frmMain.T_GPX_LISTITEM,
                                             ByVal tr As T_GHOST_TRACK,
                                             ByVal targetIndex As Integer) As T_GHOST_POINT

        Dim pt As T_GHOST_POINT
        Dim stepSec As Double
        Dim virtualRow As frmMain.T_GPX_LISTITEM
        Dim baseTime As Date
        Dim srcIdx As Integer

        pt = CreateInvalidGhostPoint(baseRow)

        If tr Is Nothing Then Return pt
        If tr.Points Is Nothing Then Return pt
        If tr.Points.Count <= 0 Then Return pt
        If tr.SourceRows Is Nothing Then Return pt
        If tr.SourceRows.Count <= 0 Then Return pt
        If targetIndex < 0 Then Return pt

        Dim goalIndex As Integer = tr.Range.BaseEndIndex
        Dim goalPoint As T_GHOST_POINT
        Dim extraCount As Integer

        If goalIndex < 0 Then Return pt
        If goalIndex > tr.Points.Count - 1 Then Return pt

        extraCount = targetIndex - goalIndex
        If extraCount <= 0 Then Return pt

        stepSec = GetGhostAfterGoalStepSeconds(tr)
        If stepSec <= 0 Then stepSec = 1.0

        goalPoint = tr.Points(goalIndex)

        baseTime = goalPoint.Time.AddMilliseconds(extraCount * stepSec * 1000.0)
        virtualRow = CreateAfterGoalVirtualBaseRow(baseRow, baseTime)

        srcIdx = tr.Range.GhostStartIndex

        ' The base start time read from Points equals the base start row's time, because
        ' BuildGhostPoints re-stamped every point.
        pt = BuildGhostPoint(
        virtualRow,
        tr.SourceRows,
        srcIdx,
        tr.Range,
        tr.Points(tr.Range.BaseStartIndex).Time,
        GetGhostStartTime(tr.SourceRows, tr.Range, tr.StartMode),
        tr.BaseStartDistance,
        True,
        tr.StartMode)

        Return pt

    End Function


    ''' <summary>
    ''' Source row to continue from after a point: the row after A for exact points, B for
    ''' interpolated ones, and -1 when neither is known.
    ''' </summary>
    Private Function GetGhostAfterGoalStartSourceIndex(ByVal pt As T_GHOST_POINT) As Integer

        If pt.IsValid = False Then Return -1

        If pt.IsExact Then
            Return pt.SourceIndexA + 1
        End If

        If pt.SourceIndexB >= 0 Then
            Return pt.SourceIndexB
        End If

        If pt.SourceIndexA >= 0 Then
            Return pt.SourceIndexA + 1
        End If

        Return -1

    End Function

    ''' <summary>
    ''' Chart rows from the track's base start to its base goal, clamped to the list view and point
    ''' counts. Base rows come from the ListView items' Tag values, and rows with no Tag or no valid
    ''' ghost point are left out. ghostIndex is a position in the ghost list.
    ''' </summary>
    Public Function BuildGhostDiffChartRows(ByVal baseLvw As ListView,
                                    ByVal ghostIndex As Integer,
                                    Optional ByVal extraStep As Integer = 0) As List(Of ChartDrawModule.T_GHOST_DIFF_CHART_POINT)

        Dim lst As New List(Of ChartDrawModule.T_GHOST_DIFF_CHART_POINT)
        Dim tr As T_GHOST_TRACK
        Dim idx As Integer
        Dim goalIdx As Integer
        Dim startDist As Double
        Dim startTime As Date
        Dim baseRow As frmMain.T_GPX_LISTITEM
        Dim row As ChartDrawModule.T_GHOST_DIFF_CHART_POINT?
        Dim i As Integer

        If baseLvw Is Nothing Then Return lst

        tr = Nothing
        If Not ResolveGhostTrackForChart(ghostIndex, tr) Then Return lst

        idx = tr.Range.BaseStartIndex
        goalIdx = tr.Range.BaseEndIndex

        If idx < 0 Then Return lst
        If goalIdx < idx Then Return lst
        If baseLvw.Items.Count <= 0 Then Return lst
        If tr.Points Is Nothing Then Return lst
        If idx > baseLvw.Items.Count - 1 Then Return lst
        If idx > tr.Points.Count - 1 Then Return lst

        If goalIdx > baseLvw.Items.Count - 1 Then
            goalIdx = baseLvw.Items.Count - 1
        End If

        If goalIdx > tr.Points.Count - 1 Then
            goalIdx = tr.Points.Count - 1
        End If

        If goalIdx < idx Then Return lst

        baseRow = GetBaseRowFromListView(baseLvw, idx)
        If baseRow Is Nothing Then Return lst

        startDist = baseRow.Distance
        startTime = baseRow.TimeUtc

        For i = idx To goalIdx
            row = BuildGhostDiffChartRowCore(baseLvw, tr, i, startDist, startTime, extraStep)
            If row.HasValue Then
                lst.Add(row.Value)
            End If
        Next

        Return lst

    End Function

    ''' <summary>
    ''' A single chart row for baseIndex, clamped into the start-to-goal span and measured from the
    ''' same start row as BuildGhostDiffChartRows.
    ''' </summary>
    Public Function GetGhostDiffChartPointAt(ByVal baseLvw As ListView,
                                     ByVal ghostIndex As Integer,
                                     ByVal baseIndex As Integer,
                                     Optional ByVal extraStep As Integer = 0) As ChartDrawModule.T_GHOST_DIFF_CHART_POINT?

        Dim tr As T_GHOST_TRACK
        Dim idx As Integer
        Dim goalIdx As Integer
        Dim startRow As frmMain.T_GPX_LISTITEM

        tr = Nothing
        If Not ResolveGhostTrackForChart(ghostIndex, tr) Then Return Nothing

        If baseLvw Is Nothing Then Return Nothing
        If baseLvw.Items.Count <= 0 Then Return Nothing
        If tr.Points Is Nothing Then Return Nothing

        idx = tr.Range.BaseStartIndex
        goalIdx = tr.Range.BaseEndIndex

        If idx < 0 Then Return Nothing
        If goalIdx < idx Then Return Nothing
        If idx > baseLvw.Items.Count - 1 Then Return Nothing
        If idx > tr.Points.Count - 1 Then Return Nothing

        If goalIdx > baseLvw.Items.Count - 1 Then
            goalIdx = baseLvw.Items.Count - 1
        End If

        If goalIdx > tr.Points.Count - 1 Then
            goalIdx = tr.Points.Count - 1
        End If

        If goalIdx < idx Then Return Nothing

        If baseIndex < idx Then
            baseIndex = idx
        End If

        If baseIndex > goalIdx Then
            baseIndex = goalIdx
        End If

        startRow = GetBaseRowFromListView(baseLvw, idx)
        If startRow Is Nothing Then Return Nothing

        Return BuildGhostDiffChartRowCore(
        baseLvw,
        tr,
        baseIndex,
        startRow.Distance,
        startRow.TimeUtc,
        extraStep)

    End Function

    ''' <summary>
    ''' DistanceM and ElapsedSec are measured from the start row and clamped at 0. DDIF is the
    ''' base distance from its start minus the ghost distance from its start.
    ''' </summary>
    Private Function BuildGhostDiffChartRowCore(ByVal baseLvw As ListView,
                                        ByVal tr As T_GHOST_TRACK,
                                        ByVal baseIndex As Integer,
                                        ByVal startDist As Double,
                                        ByVal startTime As Date,
                                        ByVal extraStep As Integer) As System.Nullable(Of ChartDrawModule.T_GHOST_DIFF_CHART_POINT)

        Dim baseRow As frmMain.T_GPX_LISTITEM
        Dim pt As T_GHOST_POINT
        Dim row As ChartDrawModule.T_GHOST_DIFF_CHART_POINT

        baseRow = GetBaseRowFromListView(baseLvw, baseIndex)
        If baseRow Is Nothing Then Return Nothing

        ' Taking the point from GetGhostPointForChart means extraStep at the goal row yields the
        ' after-goal point; a row without a valid ghost returns Nothing.
        pt = GetGhostPointForChart(tr, baseRow, baseIndex, extraStep)
        If Not pt.IsValid Then Return Nothing

        row = New ChartDrawModule.T_GHOST_DIFF_CHART_POINT

        row.DistanceM = baseRow.Distance - startDist
        If row.DistanceM < 0 Then
            row.DistanceM = 0
        End If

        row.ElapsedSec = (baseRow.TimeUtc - startTime).TotalSeconds
        If row.ElapsedSec < 0 Then
            row.ElapsedSec = 0
        End If

        row.DDIF = row.DistanceM - Math.Max(0, pt.Distance - tr.GhostStartDistance)
        row.TDIF = pt.TimeDiffSeconds
        ' A non-finite time difference falls back to the plain elapsed-time difference between
        ' base and ghost.
        If Double.IsNaN(row.TDIF) OrElse Double.IsInfinity(row.TDIF) Then
            row.TDIF = row.ElapsedSec - pt.ElapsedSeconds
        End If

        Return row

    End Function

    ''' <summary>
    ''' At the base goal row with a positive extraStep, the after-goal point is built; otherwise the
    ''' precomputed point for the row is returned.
    ''' </summary>
    Private Function GetGhostPointForChart(ByVal tr As T_GHOST_TRACK,
                                   ByVal baseRow As frmMain.T_GPX_LISTITEM,
                                   ByVal baseIndex As Integer,
                                   ByVal extraStep As Integer) As T_GHOST_POINT

        Dim pt As T_GHOST_POINT

        pt = Nothing
        pt = CreateInvalidGhostPoint(baseRow)

        If tr Is Nothing Then Return pt
        If tr.Points Is Nothing Then Return pt
        If baseIndex < 0 Then Return pt
        If baseIndex > tr.Points.Count - 1 Then Return pt

        If extraStep > 0 AndAlso baseIndex = tr.Range.BaseEndIndex Then
            Return BuildGhostPointAfterGoal(
            baseRow,
            tr,
            baseIndex,
            extraStep)
        End If
        Return tr.Points(baseIndex)

    End Function
    ''' <summary>
    ''' Chart value from the first visible ghost with a valid point at this row, with the ghost
    ''' distance in kilometres from the ghost start. A non-finite value from that ghost ends the
    ''' search with False rather than trying later ghosts.
    ''' </summary>
    Public Function TryGetFirstGhostChartValue(ByVal baseRow As frmMain.T_GPX_LISTITEM,
                               ByVal baseIndex As Integer,
                               ByVal extraStep As Integer,
                               ByVal chartKind As Integer,
                               ByRef ghostDistanceKm As Double,
                               ByRef ghostValue As Double) As Boolean

        Dim i As Integer
        Dim tr As T_GHOST_TRACK
        Dim pt As T_GHOST_POINT
        Dim value As Double

        ghostDistanceKm = Double.NaN
        ghostValue = Double.NaN

        If baseRow Is Nothing Then Return False
        If baseIndex < 0 Then Return False
        If _ghostTracks Is Nothing Then Return False
        If _ghostTracks.Count <= 0 Then Return False

        For i = 0 To _ghostTracks.Count - 1

            tr = _ghostTracks(i)
            If tr Is Nothing Then Continue For
            If tr.Visible = False Then Continue For
            If tr.Points Is Nothing Then Continue For
            If tr.SourceRows Is Nothing Then Continue For

            pt = GetGhostPointForChart(tr, baseRow, baseIndex, extraStep)
            If Not pt.IsValid Then Continue For

            value = GetGhostChartValue(tr, pt, chartKind)
            If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then Return False

            ghostDistanceKm = Math.Max(0.0, pt.Distance - tr.GhostStartDistance) / 1000.0
            ghostValue = value
            Return True

        Next

        Return False

    End Function
    ''' <summary>
    ''' Elevation and speed come straight from the point, slope from an average over a distance
    ''' window, and the sensor channels from interpolating the source rows around the point; any
    ''' other kind gives NaN.
    ''' </summary>
    Private Function GetGhostChartValue(ByVal tr As T_GHOST_TRACK,
                                ByVal pt As T_GHOST_POINT,
                                ByVal chartKind As Integer) As Double

        If tr Is Nothing Then Return Double.NaN
        If pt.IsValid = False Then Return Double.NaN

        Select Case chartKind
            Case ChartDrawModule.CHART_KIND_ELEVATION
                Return pt.Elevation
            Case ChartDrawModule.CHART_KIND_SPEED
                Return pt.Speed
            Case ChartDrawModule.CHART_KIND_SLOPE
                Return GetGhostSlopeChartValue(tr.SourceRows, pt)
            Case ChartDrawModule.CHART_KIND_HR, ChartDrawModule.CHART_KIND_CADENCE, ChartDrawModule.CHART_KIND_POWER, ChartDrawModule.CHART_KIND_AIRTEMP
                Return GetGhostSourceChartValue(tr.SourceRows, pt, chartKind)
            Case Else
                Return Double.NaN
        End Select

    End Function

    ''' <summary>
    ''' Interpolates a source column at the point's position, using SourceRatio between rows A and
    ''' B. Exact points, a missing B or a ratio of 0 return A's value as it is, and a ratio of 1 or
    ''' more returns B's. Example: HR 140 and 150 with ratio 0.3 give 143.
    ''' </summary>
    Private Function GetGhostSourceChartValue(ByVal sourceRows As List(Of frmMain.T_GPX_LISTITEM),
                                      ByVal pt As T_GHOST_POINT,
                                      ByVal chartKind As Integer) As Double

        Dim valueA As Double
        Dim valueB As Double
        Dim ratio As Double

        If sourceRows Is Nothing Then Return Double.NaN
        If sourceRows.Count <= 0 Then Return Double.NaN
        If pt.SourceIndexA < 0 OrElse pt.SourceIndexA > sourceRows.Count - 1 Then Return Double.NaN

        valueA = GetGhostSourceRowChartValue(sourceRows(pt.SourceIndexA), chartKind)
        If pt.SourceIndexB = pt.SourceIndexA Then Return valueA
        If pt.SourceIndexB < 0 OrElse pt.SourceIndexB > sourceRows.Count - 1 Then Return valueA

        ratio = pt.SourceRatio
        If ratio <= 0 Then Return valueA

        valueB = GetGhostSourceRowChartValue(sourceRows(pt.SourceIndexB), chartKind)
        If ratio >= 1 Then Return valueB

        If Double.IsNaN(valueA) OrElse Double.IsInfinity(valueA) Then Return Double.NaN
        If Double.IsNaN(valueB) OrElse Double.IsInfinity(valueB) Then Return Double.NaN
        Return LerpDouble(valueA, valueB, ratio)

    End Function

    Private Function GetGhostSourceRowChartValue(ByVal row As frmMain.T_GPX_LISTITEM,
                                         ByVal chartKind As Integer) As Double

        If row Is Nothing Then Return Double.NaN

        Select Case chartKind
            Case ChartDrawModule.CHART_KIND_ELEVATION
                Return row.Elevation
            Case ChartDrawModule.CHART_KIND_SPEED
                Return row.Speed
            Case ChartDrawModule.CHART_KIND_SLOPE
                Return row.Slope
            Case ChartDrawModule.CHART_KIND_HR
                ' A heart rate of 0 or below is treated as missing.
                If row.HR <= 0 Then Return Double.NaN
                Return row.HR
            Case ChartDrawModule.CHART_KIND_CADENCE
                Return row.Cadence
            Case ChartDrawModule.CHART_KIND_POWER
                Return row.Power
            Case ChartDrawModule.CHART_KIND_AIRTEMP
                Return row.AirTemp
            Case Else
                Return Double.NaN
        End Select

    End Function

    ''' <summary>
    ''' Mean slope of every source row within 450 m either side of the point's distance, skipping
    ''' non-finite values; with no such rows it falls back to the point's own interpolated slope.
    ''' Example: a point at 2000 m averages the rows from 1550 to 2450 m.
    ''' </summary>
    Private Function GetGhostSlopeChartValue(ByVal sourceRows As List(Of frmMain.T_GPX_LISTITEM),
                                     ByVal pt As T_GHOST_POINT) As Double

        Dim total As Double
        Dim count As Integer
        Dim pointValue As Double
        Dim windowM As Double
        Dim distMinM As Double
        Dim distMaxM As Double
        Dim i As Integer
        Dim slope As Double

        total = 0.0
        count = 0
        pointValue = GetGhostSourceChartValue(sourceRows, pt, ChartDrawModule.CHART_KIND_SLOPE)

        If sourceRows Is Nothing Then Return pointValue
        If sourceRows.Count <= 0 Then Return pointValue

        windowM = 450.0
        distMinM = pt.Distance - windowM
        distMaxM = pt.Distance + windowM

        For i = 0 To sourceRows.Count - 1
            If sourceRows(i).Distance < distMinM Then Continue For
            If sourceRows(i).Distance > distMaxM Then Continue For

            slope = sourceRows(i).Slope
            If Double.IsNaN(slope) OrElse Double.IsInfinity(slope) Then Continue For

            total += slope
            count += 1
        Next

        If count <= 0 Then Return pointValue
        Return total / count

    End Function

    ''' <summary>
    ''' ghostIndex is a position in _ghostTracks, not the track's GhostIndex field; tracks without
    ''' points are rejected.
    ''' </summary>
    Private Function ResolveGhostTrackForChart(ByVal ghostIndex As Integer,
                                       ByRef tr As T_GHOST_TRACK) As Boolean

        tr = Nothing

        If _ghostTracks Is Nothing Then Return False
        If _ghostTracks.Count <= 0 Then Return False
        If ghostIndex < 0 Then Return False
        If ghostIndex > _ghostTracks.Count - 1 Then Return False

        tr = _ghostTracks(ghostIndex)
        If tr Is Nothing Then Return False
        If tr.Points Is Nothing Then Return False

        Return True

    End Function

    ''' <summary>
    ''' Base rows are held in the list view items' Tag; a Tag of another type gives Nothing through
    ''' TryCast.
    ''' </summary>
    Private Function GetBaseRowFromListView(ByVal baseLvw As ListView,
                                    ByVal index As Integer) As frmMain.T_GPX_LISTITEM

        If baseLvw Is Nothing Then Return Nothing
        If index < 0 Then Return Nothing
        If index > baseLvw.Items.Count - 1 Then Return Nothing
        If baseLvw.Items(index).Tag Is Nothing Then Return Nothing

        Return TryCast(baseLvw.Items(index).Tag, frmMain.T_GPX_LISTITEM)

    End Function


End Module
