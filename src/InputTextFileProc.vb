Imports System.Globalization
Imports System.IO

''' <summary>
''' Text input: NMEA track files (File ▸ Open ▸ Text, /C, a dropped .txt, Recent type 3) and the
''' /MAP command-line switch.
''' </summary>
Public Module InputTextFileProc

    ''' <summary>
    ''' Reads GGA/RMC sentences of an NMEA text file and replaces the main list with them, through
    ''' the same MasterRows → view rows path a GPX load uses. A GGA and an RMC with the same time
    ''' make one point: RMC gives the date, speed and course, GGA the elevation.
    ''' </summary>
    Public Sub OpenFileText(frm As frmMain, path As String)
        Const KIND As FileCheckModule.E_IMPORT_FILE_KIND = FileCheckModule.E_IMPORT_FILE_KIND.NMEA
        CM.DebOut($"[FIL][OPE][TXT][{path}]", CM.LVL_DEBUG)

        Dim rc As FileCheckModule.T_FILE_CHECK_RESULT = FileCheckModule.CheckImportFile(path, KIND)
        If Not rc.IsOk Then
            CM.ErrMsg(FileCheckModule.GetFileCheckMessage(rc.ErrorCode, KIND) & vbCrLf & path, "")
            Exit Sub
        End If

        Dim rows As List(Of frmMain.T_GPX_LISTITEM) = Nothing
        Dim err As FileCheckModule.E_FILE_CHECK_ERROR
        Try
            err = ReadNmeaRows(File.ReadAllLines(path), rows)
        Catch ex As Exception
            CM.DebOut($"[LOD][NMEA][ERR][IO][Path:{path}][MSG:{ex.Message}]", 1 << 30)
            err = FileCheckModule.E_FILE_CHECK_ERROR.READ_FAILED
        End Try
        If err <> FileCheckModule.E_FILE_CHECK_ERROR.OK Then
            CM.ErrMsg(FileCheckModule.GetFileCheckMessage(err, KIND) & vbCrLf & path, "")
            Exit Sub
        End If

        ' A text file always replaces the list, so the whole licence count is available.
        Dim cnt As Integer = LicenseManager.GetCount()
        If cnt >= 0 AndAlso rows.Count > cnt Then
            CM.ErrMsg("The number of points loaded is limited by your license." & vbCrLf &
                      $"Limit : {cnt} / Requested : {rows.Count}", "")
            rows.RemoveRange(cnt, rows.Count - cnt)
        End If

        AppInputBlocker.Block("OPEN_TXT", 0)
        Try
            frm.ClearData(True, 0, 3, "", "")
            GpxViewBuilder.ClearViewInterpolation(frm)
            frm.MasterRows.AddRange(rows)
            ' As in LoadGpxToListView: derived values are computed only with automatic recalculation
            ' on, and slope is left to the list recalculation.
            If frm.mnuEditReCalc.Checked Then GpxFileIO.RecalcMasterRows(frm)
            frm.UpdateSensorViewFromLoadedData()
            frm.lvwGpx.Refresh()
            GpxFileIO.RefreshViewRowsAndRender(frm.lvwGpx, Globals.myTimeZone, frm)
            If frm.statsForm.isShow Then frm.statsForm.BuildStats_ALL(frm.lvwGpx)

            ' Title, walk window and map as after a GPX load (OpenFileGpx).
            frm.TITLEMSG.UpdateTitle(IO.Path.GetFileNameWithoutExtension(path), TitleManager.TITLE_UPDATE, True)
            frm.walkForm.UpdateTitle("")
            If frm.mapForm IsNot Nothing AndAlso frm.mapForm.Visible Then frm.mapForm.ShowGpxData(frm.lvwGpx, True, Nothing, True)
            frm.mapForm.SetGhostInz(frm.lvwGpx)
            RecentFileModule.NotifyRecentFileOpened(3, path)
        Catch ex As Exception
            CM.ErrMsg("Failed to load text file:" & Environment.NewLine & ex.ToString(), "")
        Finally
            AppInputBlocker.Unblock("OPEN_TXT")
        End Try
    End Sub

    ''' <summary>
    ''' /MAP name: selects a map source of MapSourceRegistry by command name or display name.
    ''' </summary>
    Public Sub CmdMapSource(mapForm As frmMap, name As String)
        If mapForm Is Nothing Then Exit Sub
        If Not MapSourceRegistry.ApplyMapSource(mapForm.GMC, name) Then
            CM.DebOut($"[ARG][MAP][NG][{name}]", CM.LVL_DEBUG)
            CM.ErrMsg("Unknown map source: " & name, "")
        End If
    End Sub

    ''' <summary>
    ''' One point being built from the sentences that share a UTC time of day.
    ''' </summary>
    Private Class NmeaFix
        Public TimeText As String
        Public TimeOfDay As TimeSpan
        Public DateUtc As Date?
        Public Lat As Double
        Public Lon As Double
        Public HasPos As Boolean
        Public Ele As Double?
        Public SpeedKnots As Double?
        Public Course As Double?
    End Class

    ''' <summary>
    ''' Returns OK with the rows, INVALID_NMEA when no GGA/RMC sentence is found, or
    ''' NO_NMEA_POSITION when none of them holds a valid fix. Sentences with a wrong checksum are
    ''' skipped. Fixes before the first dated RMC take its date; the date advances at midnight.
    ''' </summary>
    Private Function ReadNmeaRows(lines As IEnumerable(Of String), ByRef rows As List(Of frmMain.T_GPX_LISTITEM)) As FileCheckModule.E_FILE_CHECK_ERROR
        Dim fixes As New List(Of NmeaFix)
        Dim sentences As Integer = 0
        Dim cur As NmeaFix = Nothing

        For Each raw As String In lines
            Dim f() As String = SplitSentence(raw)
            If f Is Nothing OrElse f(0).Length < 5 Then Continue For
            Dim typ As String = f(0).Substring(f(0).Length - 3)
            If typ <> "GGA" AndAlso typ <> "RMC" Then Continue For
            sentences += 1

            Dim timeText As String = If(f.Length > 1, f(1), "")
            If cur Is Nothing OrElse cur.TimeText <> timeText Then
                cur = New NmeaFix With {.TimeText = timeText}
                If Not TryParseTime(timeText, cur.TimeOfDay) Then cur.TimeText = Nothing
                fixes.Add(cur)
            End If

            Dim lat, lon As Double
            If typ = "GGA" Then
                ' $--GGA,time,lat,N,lon,E,quality,sats,hdop,alt,M,...  quality 0 = no fix
                If f.Length < 10 OrElse Val(f(6)) <= 0 Then Continue For
                If Not TryParseLatLon(f(2), f(3), f(4), f(5), lat, lon) Then Continue For
                cur.Lat = lat : cur.Lon = lon : cur.HasPos = True
                Dim ele As Double
                If Double.TryParse(f(9), NumberStyles.Float, CultureInfo.InvariantCulture, ele) Then cur.Ele = ele
            Else
                ' $--RMC,time,status,lat,N,lon,E,speed(kn),course,ddmmyy,...  status A = valid
                If f.Length < 10 OrElse f(2) <> "A" Then Continue For
                If Not TryParseLatLon(f(3), f(4), f(5), f(6), lat, lon) Then Continue For
                cur.Lat = lat : cur.Lon = lon : cur.HasPos = True
                Dim v As Double
                If Double.TryParse(f(7), NumberStyles.Float, CultureInfo.InvariantCulture, v) Then cur.SpeedKnots = v
                If Double.TryParse(f(8), NumberStyles.Float, CultureInfo.InvariantCulture, v) Then cur.Course = v
                Dim d As Date
                If Date.TryParseExact(f(9), "ddMMyy", CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then cur.DateUtc = d
            End If
        Next

        rows = New List(Of frmMain.T_GPX_LISTITEM)
        If sentences = 0 Then Return FileCheckModule.E_FILE_CHECK_ERROR.INVALID_NMEA
        fixes.RemoveAll(Function(x) Not x.HasPos)
        If fixes.Count = 0 Then Return FileCheckModule.E_FILE_CHECK_ERROR.NO_NMEA_POSITION

        Dim firstDated As NmeaFix = fixes.FirstOrDefault(Function(x) x.DateUtc.HasValue AndAlso x.TimeText IsNot Nothing)
        Dim curDate As Date = If(firstDated Is Nothing, Date.MinValue, firstDated.DateUtc.Value)
        Dim prevTod As TimeSpan = If(firstDated Is Nothing, TimeSpan.Zero, firstDated.TimeOfDay)
        Dim startIdx As Integer = If(firstDated Is Nothing, 0, fixes.IndexOf(firstDated))
        ' Fixes before the first dated one run backwards from it, those after it forwards.
        For i As Integer = startIdx - 1 To 0 Step -1
            If fixes(i).TimeText Is Nothing Then Continue For
            If fixes(i).TimeOfDay > prevTod Then curDate = curDate.AddDays(-1)
            prevTod = fixes(i).TimeOfDay
            fixes(i).DateUtc = curDate
        Next
        If firstDated IsNot Nothing Then curDate = firstDated.DateUtc.Value : prevTod = firstDated.TimeOfDay
        For i As Integer = startIdx To fixes.Count - 1
            If fixes(i).TimeText Is Nothing Then Continue For
            If fixes(i).DateUtc.HasValue Then
                curDate = fixes(i).DateUtc.Value
            ElseIf fixes(i).TimeOfDay < prevTod Then
                curDate = curDate.AddDays(1)
            End If
            prevTod = fixes(i).TimeOfDay
            fixes(i).DateUtc = curDate
        Next

        For Each x In fixes
            ' Without any RMC date (or time) the point has no time: DateTime.MinValue.
            Dim tUtc As Date = Nothing
            If firstDated IsNot Nothing AndAlso x.TimeText IsNot Nothing Then
                tUtc = DateTime.SpecifyKind(x.DateUtc.Value.Add(x.TimeOfDay), DateTimeKind.Utc)
            End If
            ' Speed is held in km/h and RawSpeed in m/s, as for GPX (1 kn = 1.852 km/h).
            rows.Add(New frmMain.T_GPX_LISTITEM With {
                .TimeUtc = tUtc,
                .Latitude = x.Lat,
                .Longitude = x.Lon,
                .Elevation = If(x.Ele.HasValue, x.Ele.Value, 0.0),
                .Speed = If(x.SpeedKnots.HasValue, x.SpeedKnots.Value * 1.852, Double.NaN),
                .Distance = Double.NaN,
                .Gap = Double.NaN,
                .Slope = Double.NaN,
                .Heading = GpxFileIO.DegreesTo16Wind(If(x.Course.HasValue, x.Course.Value, Double.NaN)),
                .HeadingDeg = If(x.Course.HasValue, x.Course.Value, Double.NaN),
                .Cadence = Double.NaN,
                .Power = Double.NaN,
                .AirTemp = Double.NaN,
                .RawSpeed = If(x.SpeedKnots.HasValue, x.SpeedKnots.Value * 1.852 / 3.6, Double.NaN),
                .RawCourse = If(x.Course.HasValue, x.Course.Value, Double.NaN)
            })
        Next
        Return FileCheckModule.E_FILE_CHECK_ERROR.OK
    End Function

    ''' <summary>
    ''' Splits "$GPRMC,...*hh" into its fields. Returns Nothing for a line that is not a sentence or
    ''' whose checksum (when present) does not match.
    ''' </summary>
    Private Function SplitSentence(raw As String) As String()
        If raw Is Nothing Then Return Nothing
        Dim s As String = raw.Trim()
        Dim p As Integer = s.IndexOf("$"c)
        If p < 0 Then Return Nothing
        s = s.Substring(p + 1)
        Dim star As Integer = s.IndexOf("*"c)
        If star >= 0 Then
            Dim sum As Integer = 0
            For Each c As Char In s.Substring(0, star)
                sum = sum Xor AscW(c)
            Next
            Dim given As Integer
            If Not Integer.TryParse(s.Substring(star + 1).Trim(), NumberStyles.HexNumber, CultureInfo.InvariantCulture, given) OrElse given <> sum Then Return Nothing
            s = s.Substring(0, star)
        End If
        Return s.Split(","c)
    End Function

    Private Function TryParseTime(text As String, ByRef tod As TimeSpan) As Boolean
        ' hhmmss or hhmmss.sss
        Dim v As Double
        If text Is Nothing OrElse text.Length < 6 Then Return False
        If Not Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, v) Then Return False
        Dim hh As Integer = CInt(Math.Floor(v / 10000))
        Dim mm As Integer = CInt(Math.Floor(v / 100)) Mod 100
        Dim ss As Double = v - hh * 10000 - mm * 100
        If hh > 23 OrElse mm > 59 OrElse ss >= 60 Then Return False
        tod = New TimeSpan(hh, mm, 0).Add(TimeSpan.FromMilliseconds(Math.Round(ss * 1000)))
        Return True
    End Function

    ''' <summary>
    ''' ddmm.mmmm / dddmm.mmmm with hemisphere letters into signed degrees.
    ''' </summary>
    Private Function TryParseLatLon(latText As String, ns As String, lonText As String, ew As String,
                                    ByRef lat As Double, ByRef lon As Double) As Boolean
        Dim a, b As Double
        If Not Double.TryParse(latText, NumberStyles.Float, CultureInfo.InvariantCulture, a) Then Return False
        If Not Double.TryParse(lonText, NumberStyles.Float, CultureInfo.InvariantCulture, b) Then Return False
        lat = Math.Floor(a / 100) + (a Mod 100) / 60.0
        lon = Math.Floor(b / 100) + (b Mod 100) / 60.0
        If ns = "S" Then lat = -lat Else If ns <> "N" Then Return False
        If ew = "W" Then lon = -lon Else If ew <> "E" Then Return False
        Dim msg As String = ""
        Return GpxValueValidator.ValidateGpxSourceLatitude(lat, msg) AndAlso GpxValueValidator.ValidateGpxSourceLongitude(lon, msg)
    End Function

End Module
