Imports Xunit
Imports Turbo_GPX

Public Class GpxFileTests

    ' TrackGpx's three points with Garmin HR/cadence/air temperature (TrackPointExtension v1) and
    ' power (PowerExtension): HR 120, 130, 140; cadence 80, 85, 90; power 200, 210, 220.
    Private Shared ReadOnly GPX As String = TrackGpx(ext:=Function(i) _
        $"<gpxtpx:TrackPointExtension><gpxtpx:atemp>21.5</gpxtpx:atemp><gpxtpx:hr>{120 + 10 * i}</gpxtpx:hr><gpxtpx:cad>{80 + 5 * i}</gpxtpx:cad></gpxtpx:TrackPointExtension>" &
        $"<gpxpx:PowerExtension><gpxpx:PowerInWatts>{200 + 10 * i}</gpxpx:PowerInWatts></gpxpx:PowerExtension>", name:="Morning Ride")

    Private Shared Function Rows(f As frmMain) As List(Of frmMain.T_GPX_LISTITEM)
        ' Each row is read from its ListViewItem's Tag in displayed order, so the tests check
        ' exactly the objects the list holds.
        Return f.lvwGpx.Items.Cast(Of ListViewItem)().Select(Function(it) CType(it.Tag, frmMain.T_GPX_LISTITEM)).ToList()
    End Function

    <Fact>
    Public Sub OpenSaveReopen_RowsCarryFileValues_AndRoundTripUnchanged()
        Dim saved As String = TempPath(".gpx")
        Dim f = ShowMain()
        Try
            ' Recalculation is switched on before loading, and the Distance, Gap and Speed asserts
            ' below depend on it.
            f.mnuEditReCalc.Checked = True
            ' A second argument of 3 replaces the list, as the reopen below shows by giving three
            ' rows, not six. The Add test passes 0 to append instead.
            f.OpenFileGpx(WriteTemp(GPX, ".gpx"), 3, 1, 1)

            Dim first = Rows(f)
            Assert.Equal(3, first.Count)
            Assert.Contains("3", f.stpCount.Text)
            Assert.Equal("Morning Ride", GpxMeta.Load.Meta_Name)
            Assert.Equal(New DateTime(2024, 1, 1, 0, 1, 0, DateTimeKind.Utc), first(1).TimeUtc)
            ' Point 1 is 0.00045° of latitude north of point 0, which is about 50 m; the Gap and
            ' Distance ranges allow for that.
            Assert.Equal(35.00045, first(1).Latitude, 9)
            Assert.Equal(139.0, first(1).Longitude, 9)
            Assert.Equal(15.0, first(1).Elevation, 9)
            Assert.Equal(0.0, first(0).Distance, 9)
            ' Ranges are used here instead of exact values, to leave room for rounding in the
            ' distance formula.
            Assert.InRange(first(1).Gap, 49.5, 50.5)
            Assert.InRange(first(2).Distance, 99.0, 101.0)
            Assert.InRange(first(2).Speed, 2.97, 3.03)          ' 50 m per minute = 3 km/h
            Assert.Equal(130, first(1).HR)
            Assert.Equal(85.0, first(1).Cadence, 9)
            Assert.Equal(210.0, first(1).Power, 9)
            Assert.Equal(21.5, first(1).AirTemp, 9)

            ' File > Save as extended GPX keeps the sensors; opening it again gives the same rows.
            f.SaveFileAs(saved, 0, Globals.FILE_SAVE_GPX_EXTENDED)
            f.OpenFileGpx(saved, 3, 1, 1)
            Dim again = Rows(f)
            Assert.Equal(first.Count, again.Count)
            Assert.Equal("Morning Ride", GpxMeta.Load.Meta_Name)
            For i As Integer = 0 To first.Count - 1
                Dim a = first(i), b = again(i)
                Assert.Equal(a.TimeUtc, b.TimeUtc)
                Assert.Equal(a.Latitude, b.Latitude, 9)
                Assert.Equal(a.Longitude, b.Longitude, 9)
                Assert.Equal(a.Elevation, b.Elevation, 9)
                Assert.Equal(a.Distance, b.Distance, 6)
                Assert.Equal(a.Gap, b.Gap, 6)
                Assert.Equal(a.Speed, b.Speed, 6)
                Assert.Equal(a.Heading, b.Heading)
                Assert.Equal(a.HR, b.HR)
                Assert.Equal(a.Cadence, b.Cadence, 9)
                Assert.Equal(a.Power, b.Power, 9)
                Assert.Equal(a.AirTemp, b.AirTemp, 9)
            Next
        Finally
            f.Dispose()
            ' Only the saved copy is deleted here; the source file came from WriteTemp.
            If IO.File.Exists(saved) Then IO.File.Delete(saved)
        End Try
    End Sub

    <Fact>
    Public Sub SaveFile_PlainGpx_SelectedExtended_AndCsv()
        Dim f = OpenMainWithTrack(GPX)
        Try
            Dim all = TempPath(".gpx"), sel = TempPath(".gpx"), csv = TempPath(".csv")
            f.SaveFileAs(all, 0, Globals.FILE_SAVE_GPX)
            f.SaveFileAs(csv, 0, Globals.FILE_SAVE_CSV)
            ' The CSV begins with the UTF-8 byte order mark EF BB BF.
            Assert.Equal(New Byte() {&HEF, &HBB, &HBF}, IO.File.ReadAllBytes(csv).Take(3).ToArray())
            Dim lines = IO.File.ReadAllLines(csv)
            ' The file has one header line plus one line for each of the three points.
            Assert.Equal(4, lines.Length)
            Assert.StartsWith("""No"",""Time"",""Latitude"",""Longitude""", lines(0))
            Assert.StartsWith("""1"",", lines(1))
            ' The last point's latitude of 35.0009 is written quoted, with ten decimals.
            Assert.Contains("""35.0009000000""", lines(3))

            f.lvwGpx.Items(0).Selected = True
            f.lvwGpx.Items(2).Selected = True
            ' A second argument of 1 saves only the selected rows, 0 and 2. The CSV then has a
            ' header and two lines, and the second is numbered 3 because rows keep their list
            ' number.
            f.SaveFileAs(sel, 1, Globals.FILE_SAVE_GPX_EXTENDED)
            f.SaveFileAs(csv, 1, Globals.FILE_SAVE_CSV)
            lines = IO.File.ReadAllLines(csv)
            Assert.Equal(3, lines.Length)
            Assert.StartsWith("""3"",", lines(2))

            f.OpenFileGpx(all, 3, 1, 1)
            Assert.Equal(3, f.lvwGpx.Items.Count)
            f.OpenFileGpx(sel, 3, 1, 1)
            Assert.Equal(2, f.lvwGpx.Items.Count)
            Assert.Equal(120, Rows(f)(0).HR)   ' extended keeps HR

            ' A point read without a time is saved without one.
            f.OpenFileGpx(WriteTemp(TrackGpx().Replace("<time>2024-01-01T00:01:00Z</time>", ""), ".gpx"), 3, 1, 1)
            f.SaveFileAs(all, 0, Globals.FILE_SAVE_GPX)
            Assert.DoesNotContain("<time>0001-", IO.File.ReadAllText(all))
        Finally
            f.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub OpenAdd_AppendsRows_NumberingAndDistanceContinue()
        Dim f = OpenMainWithTrack()
        Try
            ' This second file covers minutes 10 to 12, and mode 0 appends it to the list already
            ' loaded.
            f.OpenFileGpx(WriteTemp(TrackGpx({10, 11, 12}), ".gpx"), 0, 1, 1)   ' File ▸ Open ▸ Add
            Dim r = Rows(f)
            Assert.Equal(6, r.Count)
            ' Numbering carries on from the first file, so the first added row is No 4.
            Assert.Equal("4", f.lvwGpx.Items(3).SubItems(Globals.LVW_NO).Text)
            ' The whole list is recalculated: the added track joins the last point (about 100 m back).
            Assert.Equal(r(2).Distance + r(3).Gap, r(3).Distance, 6)
            ' The total is about 300 m: 100 m along the first track, 100 m back to the start, and
            ' 100 m along the added track.
            Assert.InRange(r(5).Distance, 299.0, 301.0)

            ' File ▸ Open ▸ Add cancelled: the strip still counts the list.
            WithModal(Sub() f.mnuFileOpenAdd.PerformClick(), Sub(b) b.Close())
            Assert.Contains("6", f.stpCount.Text)
        Finally
            f.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub ProgressHub_ReportsReachMainStatusStrip()
        Dim f = ShowMain()
        Try
            ProgressHub.PROGRESS_BEGIN("Loading GPX Data", False, "MAIN", False)
            ' PROGRESS_BEGIN shows the message and resets the bar to 0.
            Assert.Equal("Loading GPX Data", f.stpMsg.Text.Trim())
            Assert.Equal(0, f.stpBar.Value)

            ProgressHub.PROGRESS_UPDATEEX(50, 200, "Loading GPX Data", 5, False, "MAIN", False, 100)
            ' 50 of 200 is 25 %, and on a maximum of 100 the bar reads 25.
            Assert.Equal(25, f.stpBar.Value)
            ' Less than the 5 % step since the last report: the bar stays.
            ProgressHub.PROGRESS_UPDATEEX(59, 200, "Loading GPX Data", 5, False, "MAIN", False, 100)
            ' 59 of 200 is 29.5 %, only 4.5 points above the last report of 25.
            Assert.Equal(25, f.stpBar.Value)
            ' The map window's work is shown on the main strip too.
            ProgressHub.PROGRESS_UPDATE(60, "Rebuilding Markers", False, "MAP", False)
            ' A source of "MAP" still drives the main strip, and the bar takes 60 as given.
            Assert.Equal(60, f.stpBar.Value)
            Assert.Equal("Rebuilding Markers", f.stpMsg.Text.Trim())
            ' A caller asking for no progress changes nothing.
            ProgressHub.PROGRESS_UPDATE(90, "Silent", False, "MAIN", True)
            Assert.Equal(60, f.stpBar.Value)

            ProgressHub.PROGRESS_END("Loading GPX Data", False, "MAIN", False)
            ' PROGRESS_END resets the bar to 0 and blanks the message.
            Assert.Equal(0, f.stpBar.Value)
            Assert.Equal("", f.stpMsg.Text.Trim())
        Finally
            f.Dispose()
        End Try
    End Sub

End Class
