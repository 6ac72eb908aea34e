Imports Xunit
Imports Turbo_GPX

Public Class GpxFileTests

    ' Three points heading north, 1 min and about 50 m apart, with Garmin HR/cadence/air
    ' temperature (TrackPointExtension v1) and power (PowerExtension).
    Private Shared Function Pt(lat As String, ele As Integer, min As Integer, hr As Integer, cad As Integer, pwr As Integer) As String
        Return $"<trkpt lat=""{lat}"" lon=""139.0""><ele>{ele}</ele><time>2024-01-01T00:0{min}:00Z</time><extensions>" &
               $"<gpxtpx:TrackPointExtension><gpxtpx:atemp>21.5</gpxtpx:atemp><gpxtpx:hr>{hr}</gpxtpx:hr><gpxtpx:cad>{cad}</gpxtpx:cad></gpxtpx:TrackPointExtension>" &
               $"<gpxpx:PowerExtension><gpxpx:PowerInWatts>{pwr}</gpxpx:PowerInWatts></gpxpx:PowerExtension></extensions></trkpt>"
    End Function

    Private Shared ReadOnly GPX As String =
        "<?xml version=""1.0"" encoding=""UTF-8""?>" &
        "<gpx version=""1.1"" creator=""test"" xmlns=""http://www.topografix.com/GPX/1/1""" &
        " xmlns:gpxtpx=""http://www.garmin.com/xmlschemas/TrackPointExtension/v1""" &
        " xmlns:gpxpx=""http://www.garmin.com/xmlschemas/PowerExtension/v1"">" &
        "<metadata><name>Morning Ride</name></metadata><trk><trkseg>" &
        Pt("35.0", 10, 0, 120, 80, 200) & Pt("35.00045", 15, 1, 130, 85, 210) & Pt("35.0009", 20, 2, 140, 90, 220) &
        "</trkseg></trk></gpx>"

    Private Shared Function TempPath(ext As String) As String
        Return IO.Path.Combine(IO.Path.GetTempPath(), "gpxf_" & Guid.NewGuid().ToString("N") & ext)
    End Function

    Private Shared Function Rows(f As frmMain) As List(Of frmMain.T_GPX_LISTITEM)
        Return f.lvwGpx.Items.Cast(Of ListViewItem)().Select(Function(it) CType(it.Tag, frmMain.T_GPX_LISTITEM)).ToList()
    End Function

    <Fact>
    Public Sub OpenSaveReopen_RowsCarryFileValues_AndRoundTripUnchanged()
        Dim src As String = TempPath(".gpx")
        Dim saved As String = TempPath(".gpx")
        IO.File.WriteAllText(src, GPX)
        Dim f As New frmMain()
        Try
            f.Show()
            Application.DoEvents()
            f.mnuEditReCalc.Checked = True
            f.OpenFileGpx(src, 3, 1, 1)

            Dim first = Rows(f)
            Assert.Equal(3, first.Count)
            Assert.Equal("Morning Ride", GpxMeta.Load.Meta_Name)
            Assert.Equal(New DateTime(2024, 1, 1, 0, 1, 0, DateTimeKind.Utc), first(1).TimeUtc)
            Assert.Equal(35.00045, first(1).Latitude, 9)
            Assert.Equal(139.0, first(1).Longitude, 9)
            Assert.Equal(15.0, first(1).Elevation, 9)
            Assert.Equal(0.0, first(0).Distance, 9)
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
            IO.File.Delete(src)
            If IO.File.Exists(saved) Then IO.File.Delete(saved)
        End Try
    End Sub

    <Fact>
    Public Sub ProgressHub_ReportsReachMainStatusStrip()
        Dim f As New frmMain()
        Try
            f.Show()
            Application.DoEvents()
            ProgressHub.PROGRESS_BEGIN("Loading GPX Data", False, "MAIN", False)
            Assert.Equal("Loading GPX Data", f.stpMsg.Text.Trim())
            Assert.Equal(0, f.stpBar.Value)

            ProgressHub.PROGRESS_UPDATEEX(50, 200, "Loading GPX Data", 5, False, "MAIN", False, 100)
            Assert.Equal(25, f.stpBar.Value)
            ' Less than the 5 % step since the last report: the bar stays.
            ProgressHub.PROGRESS_UPDATEEX(59, 200, "Loading GPX Data", 5, False, "MAIN", False, 100)
            Assert.Equal(25, f.stpBar.Value)
            ' The map window's work is shown on the main strip too.
            ProgressHub.PROGRESS_UPDATE(60, "Rebuilding Markers", False, "MAP", False)
            Assert.Equal(60, f.stpBar.Value)
            Assert.Equal("Rebuilding Markers", f.stpMsg.Text.Trim())
            ' A caller asking for no progress changes nothing.
            ProgressHub.PROGRESS_UPDATE(90, "Silent", False, "MAIN", True)
            Assert.Equal(60, f.stpBar.Value)

            ProgressHub.PROGRESS_END("Loading GPX Data", False, "MAIN", False)
            Assert.Equal(0, f.stpBar.Value)
            Assert.Equal("", f.stpMsg.Text.Trim())
        Finally
            f.Dispose()
        End Try
    End Sub

End Class
