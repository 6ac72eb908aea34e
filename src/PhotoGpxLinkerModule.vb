Imports System
Imports System.Windows.Forms
Imports System.Collections.Generic

Public Module PhotoGpxLinkerModule

    ' =============================
    '  Constance
    ' =============================
    Public Const LINKTYPE_GPS_TIME As Integer = 1 ' Matching type Photo and GPX list 1:GPSTime
    Public Const LINKTYPE_SHOOT_TIME As Integer = 2 ' Matching type Photo and GPX list 2:SHOOTTime
    Public Const LINKTYPE_POSITION As Integer = 3 ' Matching type Photo and GPX list 3:GPSPosition
    ''' <summary>
    ''' Equals the highest type value, 3.
    ''' </summary>
    Public Const LINKTYPE_MAX As Integer = 3 ' Matching type max item count

    ' =============================
    '  structure
    ' =============================
    Public Structure T_PHOTO_LINK_RESULT ' -  Structure to hold matching result information
        ''' <summary>
        ''' -1 means no match. MatchType is then 0.
        ''' </summary>
        Public GpxIndex As Integer ' GPXList Index
        Public MatchType As Integer ' Matching Type
        Public DiffValue As Double ' for Time:Sec / for Position:Meters
    End Structure

    '=========================================================
    '  Photo between GPX Pair build core
    '  -  For Step1 Both ListView and memory photo list created
    '  -  Build Photo<-->GPX per Photo
    '  -  Set matching type information into GPS listitem by PhotoId
    '  -  Update matching information
    '=========================================================
    Public Sub BuildPhotoLinkCore(
    lvw As ListView,
    photos As List(Of PhotoGpxModule.T_PHOTO_META),
    tz As TimeZoneInfo,
    gpsTimeParamSec As Integer,
    shootTimeParamSec As Integer,
    distParamM As Double,
    enabledTypes As List(Of Integer),
    mapPoint As Dictionary(Of String, Integer),
    hitType As Dictionary(Of String, Integer),
    info As Dictionary(Of String, T_PHOTO_LINK_RESULT),
    linkMarks() As String
)
        ' Returns before clearing, so an empty list or no photos leaves the previous results in
        ' the dictionaries.
        If lvw Is Nothing OrElse lvw.Items.Count = 0 OrElse photos Is Nothing OrElse photos.Count = 0 Then Exit Sub

        ' --- Reset previous matching info ---
        mapPoint.Clear()
        hitType.Clear()
        info.Clear()

        ' --- Track which GPX rows are already linked (per Photo) ---
        Dim usedGpxIdx As New HashSet(Of Integer)()

        ' ---------------------------------------------------------------------
        ' Strategy:
        '   Per Photo, try GPS Time -> Shoot Time -> Position
        '   (only when enabled and Photo has the corresponding value)
        ' ---------------------------------------------------------------------
        Dim photoTotal As Integer = photos.Count
        Dim photoDone As Integer = 0
        ' Finally closes the progress display even if a match throws.
        ProgressHub.PROGRESS_BEGIN("Linking Photos to GPX", False, "MAP", False)
        Try
            For i As Integer = 0 To photos.Count - 1
                photoDone += 1
                ProgressHub.PROGRESS_UPDATEEX(photoDone, photoTotal, "Linking Photos to GPX", 5, False, "MAP", False, 100)
                Dim p As PhotoGpxModule.T_PHOTO_META = photos(i)
                Dim rs As T_PHOTO_LINK_RESULT
                rs = New T_PHOTO_LINK_RESULT With {.GpxIndex = -1, .MatchType = 0, .DiffValue = 0.0}

                ' --- GPS Time matching (highest priority) ---
                If enabledTypes.Contains(LINKTYPE_GPS_TIME) AndAlso p.HasGpsTime Then
                    rs = Match_GpsTime(lvw, p, gpsTimeParamSec, usedGpxIdx)
                    CM.DebOut($"[PHT][GPS][RES][idx={i}][gpx={rs.GpxIndex}]", CM.LVL_DEBUG)
                End If

                ' --- Shoot Time matching (second priority) ---
                If rs.GpxIndex < 0 AndAlso enabledTypes.Contains(LINKTYPE_SHOOT_TIME) AndAlso p.HasShootTime Then
                    rs = Match_ShootTime(lvw, p, tz, shootTimeParamSec, usedGpxIdx)
                    CM.DebOut($"[PHT][SHT][RES][idx={i}][gpx={rs.GpxIndex}]", CM.LVL_DEBUG)
                End If

                ' --- Position matching (last) ---
                If rs.GpxIndex < 0 AndAlso enabledTypes.Contains(LINKTYPE_POSITION) AndAlso p.HasGps Then
                    rs = Match_Position(lvw, p, distParamM, usedGpxIdx)
                    CM.DebOut($"[PHT][POS][RES][idx={i}][gpx={rs.GpxIndex}]", CM.LVL_DEBUG)
                End If

                ' --- Apply matching result into ListView + Dictionaries ---
                If rs.GpxIndex >= 0 Then
                    Dim lvi As ListViewItem = lvw.Items(rs.GpxIndex)
                    Dim pid As String = lvi.Name

                    ' A match on an item with an empty Name, or a Tag that is not T_GPX_LISTITEM,
                    ' is dropped. That row is not marked used, so a later photo can still take it.
                    If Not String.IsNullOrEmpty(pid) Then
                        ' --- Update matching flag on the GPX item ---
                        Dim tag As frmMain.T_GPX_LISTITEM = TryCast(lvi.Tag, frmMain.T_GPX_LISTITEM) ' -  Get GPX list item
                        If tag IsNot Nothing Then
                            tag.MatchId = rs.MatchType ' - Save matching type 
                            mapPoint(pid) = i ' -  Save photo index
                            hitType(pid) = rs.MatchType ' -  Save matching type information
                            info(pid) = rs ' -  Save matching result information
                            usedGpxIdx.Add(rs.GpxIndex)
                        End If
                    End If
                End If
            Next
        Finally
            ProgressHub.PROGRESS_END("Linking Photos to GPX", False, "MAP", False)
        End Try
    End Sub

    ' -------------------------------------------------------------
    ' Match by GPS Time (UTC)
    ' -------------------------------------------------------------
    Private Function Match_GpsTime(lvw As ListView,
                                   p As PhotoGpxModule.T_PHOTO_META,
                                   sec As Integer,
                                   usedGpx As HashSet(Of Integer)) As T_PHOTO_LINK_RESULT
        Dim rs As New T_PHOTO_LINK_RESULT With {.GpxIndex = -1, .MatchType = 0, .DiffValue = 0.0}
        ' The first row within tolerance in list order wins, not the closest. With sec 30 and rows
        ' 25 s then 2 s away, the 25 s row is taken.
        For i As Integer = 0 To lvw.Items.Count - 1
            If usedGpx IsNot Nothing AndAlso usedGpx.Contains(i) Then Continue For
            Dim g As frmMain.T_GPX_LISTITEM = TryCast(lvw.Items(i).Tag, frmMain.T_GPX_LISTITEM)
            ' Rows with no time (DateTime.MinValue) are skipped.
            If g Is Nothing OrElse g.TimeUtc = DateTime.MinValue Then Continue For
            Dim diffSec As Double = Math.Abs((g.TimeUtc - p.GpsTimeUtc).TotalSeconds)
            ' sec 0 or below means only an exact time matches.
            If diffSec = 0 OrElse (sec > 0 AndAlso diffSec <= sec) Then
                rs.GpxIndex = i
                rs.MatchType = LINKTYPE_GPS_TIME
                rs.DiffValue = diffSec
                Return rs
            End If
        Next
        Return rs
    End Function

    ' -------------------------------------------------------------
    ' Match by Shoot Time (convert UTC->Local with TimeZone)
    ' -------------------------------------------------------------
    Private Function Match_ShootTime(lvw As ListView,
                                     p As PhotoGpxModule.T_PHOTO_META,
                                     tz As TimeZoneInfo,
                                     sec As Integer,
                                     usedGpx As HashSet(Of Integer)) As T_PHOTO_LINK_RESULT
        Dim rs As New T_PHOTO_LINK_RESULT With {.GpxIndex = -1, .MatchType = 0, .DiffValue = 0.0}
        For i As Integer = 0 To lvw.Items.Count - 1
            If usedGpx IsNot Nothing AndAlso usedGpx.Contains(i) Then Continue For
            Dim g As frmMain.T_GPX_LISTITEM = TryCast(lvw.Items(i).Tag, frmMain.T_GPX_LISTITEM)
            If g Is Nothing OrElse g.TimeUtc = DateTime.MinValue Then Continue For
            ' GPX UTC time is moved into tz before comparing with the camera's local shooting
            ' time. For example, 03:00 UTC in a +09:00 zone becomes 12:00.
            Dim local As DateTime = TimeZoneInfo.ConvertTimeFromUtc(g.TimeUtc, tz)
            Dim diffSec As Double = Math.Abs((local - p.ShootTimeLocal).TotalSeconds)
            If diffSec = 0 OrElse (sec > 0 AndAlso diffSec <= sec) Then
                rs.GpxIndex = i
                rs.MatchType = LINKTYPE_SHOOT_TIME
                rs.DiffValue = diffSec
                Return rs
            End If
        Next
        Return rs
    End Function

    ' -------------------------------------------------------------
    ' Match by Position (Haversine meters)
    ' -------------------------------------------------------------
    Private Function Match_Position(lvw As ListView,
                                    p As PhotoGpxModule.T_PHOTO_META,
                                    distM As Double,
                                    usedGpx As HashSet(Of Integer)) As T_PHOTO_LINK_RESULT
        Dim rs As New T_PHOTO_LINK_RESULT With {.GpxIndex = -1, .MatchType = 0, .DiffValue = 0.0}
        For i As Integer = 0 To lvw.Items.Count - 1
            If usedGpx IsNot Nothing AndAlso usedGpx.Contains(i) Then Continue For
            Dim g As frmMain.T_GPX_LISTITEM = TryCast(lvw.Items(i).Tag, frmMain.T_GPX_LISTITEM)
            ' Time is not checked. Any row with a Tag is compared by position.
            If g Is Nothing Then Continue For
            Dim d As Double = GeoDistance.GetDistanceMeters(g.Latitude, g.Longitude, p.Latitude, p.Longitude)
            ' distM 0 or below means only identical coordinates match.
            If d = 0 OrElse (distM > 0 AndAlso d <= distM) Then
                rs.GpxIndex = i
                rs.MatchType = LINKTYPE_POSITION
                rs.DiffValue = d
                Return rs
            End If
        Next
        Return rs
    End Function

End Module
