Imports System.Reflection
Imports Xunit
Imports Turbo_GPX

Public Class StartTests

    ' Three points; the first carries a heart rate (Garmin TrackPointExtension v1).
    Private Const GPX As String =
        "<?xml version=""1.0"" encoding=""UTF-8""?>" &
        "<gpx version=""1.1"" creator=""test"" xmlns=""http://www.topografix.com/GPX/1/1"" xmlns:tp=""http://www.garmin.com/xmlschemas/TrackPointExtension/v1""><trk><trkseg>" &
        "<trkpt lat=""35.0"" lon=""139.0""><ele>10</ele><time>2024-01-01T00:00:00Z</time><extensions><tp:TrackPointExtension><tp:hr>120</tp:hr></tp:TrackPointExtension></extensions></trkpt>" &
        "<trkpt lat=""35.00045"" lon=""139.0""><ele>15</ele><time>2024-01-01T00:01:00Z</time></trkpt>" &
        "<trkpt lat=""35.0009"" lon=""139.0""><ele>20</ele><time>2024-01-01T00:02:00Z</time></trkpt>" &
        "</trkseg></trk></gpx>"

    Private Shared Function TempPath(ext As String) As String
        Return IO.Path.Combine(IO.Path.GetTempPath(), "start_" & Guid.NewGuid().ToString("N") & ext)
    End Function

    ''' <summary>The program's own start: constructor, Load (Show) and Shown (message pump).</summary>
    Private Shared Function StartMain() As frmMain
        Dim f As New frmMain()
        f.Show()
        Application.DoEvents()
        Return f
    End Function

    Private Shared Function StartWithTrack() As frmMain
        Dim f = StartMain()
        Dim p = TempPath(".gpx")
        IO.File.WriteAllText(p, GPX)
        f.OpenFileGpx(p, 3, 1, 1)  ' File ▸ Open ▸ New, per picked file
        Return f
    End Function

    <Fact>
    Public Sub Start_ShowsEmptyListAndChildWindows_ThenOpenLoadsGpx()
        Dim f = StartMain()
        Try
            Assert.StartsWith("Turbo GPX", f.Text)
            Assert.Equal(17, f.lvwGpx.Columns.Count)
            Assert.Equal("Elevation(m)", f.lvwGpx.Columns(Globals.LVW_ELEV).Text)
            Assert.Same(f.ctxLvwGpx, f.lvwGpx.ContextMenuStrip)
            Assert.Equal(0, f.lvwGpx.Items.Count)
            Assert.NotNull(f.mapForm) : Assert.NotNull(f.walkForm) : Assert.NotNull(f.statsForm) : Assert.NotNull(f.findgpxForm)
            Assert.Equal(Globals.BOOT_RUN, Globals.BOOT_MODE)

            Dim p = TempPath(".gpx")
            IO.File.WriteAllText(p, GPX)
            f.OpenFileGpx(p, 3, 1, 1)
            Assert.Equal(3, f.lvwGpx.Items.Count)
            Assert.Contains("3", f.stpCount.Text)
        Finally
            f.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub SensorColumns_ShowWhenDataHasThem_OrViewMenuAsks()
        Dim f = StartWithTrack()
        Try
            Assert.True(f.lvwGpx.Columns(Globals.LVW_HR).Width > 0)      ' HR in the file
            Assert.Equal(0, f.lvwGpx.Columns(Globals.LVW_CAD).Width)    ' no cadence
            f.mnuViewCadence.Checked = True
            f.ApplySensorViewColumns()
            Assert.Equal(Globals.LVW_COL_WIDTH_SENSOR, f.lvwGpx.Columns(Globals.LVW_CAD).Width)
        Finally
            f.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub SaveFile_WritesGpxAllAndSelected_AndCsv()
        Dim f = StartWithTrack()
        Try
            Dim all = TempPath(".gpx"), sel = TempPath(".gpx"), csv = TempPath(".csv")
            f.SaveFileAs(all, 0, Globals.FILE_SAVE_GPX)
            f.lvwGpx.Items(0).Selected = True
            f.lvwGpx.Items(2).Selected = True
            f.SaveFileAs(sel, 1, Globals.FILE_SAVE_GPX_EXTENDED)
            f.SaveFileAs(csv, 0, Globals.FILE_SAVE_CSV)

            f.OpenFileGpx(all, 3, 1, 1)
            Assert.Equal(3, f.lvwGpx.Items.Count)
            f.OpenFileGpx(sel, 3, 1, 1)
            Assert.Equal(2, f.lvwGpx.Items.Count)
            Assert.Equal(120, CType(f.lvwGpx.Items(0).Tag, frmMain.T_GPX_LISTITEM).HR)   ' extended keeps HR
            Assert.Equal(4, IO.File.ReadAllLines(csv).Count(Function(l) l.Trim() <> ""))  ' header + 3 rows
        Finally
            f.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub Ini_ClosingSaves_NextStartReadsLayoutSlopeAndTimeZone()
        Dim dir = TempPath("")
        IO.Directory.CreateDirectory(dir)
        Globals.DATA_BASE_DIR = dir
        Try
            Dim f = StartMain()
            f.SetBounds(30, 40, 700, 500)
            f.prmSlope.idx = 3 : f.prmSlope.win_siz = 7 : f.prmSlope.gap = 250
            Globals.myTimeZone = TimeZoneInfo.FindSystemTimeZoneById("UTC")
            ' Application.Exit-style close: no question, settings saved.
            GetType(frmMain).GetMethod("frmMain_FormClosing", BindingFlags.Instance Or BindingFlags.NonPublic).
                Invoke(f, {f, New FormClosingEventArgs(CloseReason.ApplicationExitCall, False)})
            f.Dispose()
            Globals.myTimeZone = TimeZoneInfo.FindSystemTimeZoneById("Tokyo Standard Time")

            Dim g = StartMain()
            Try
                Assert.Equal(New Rectangle(30, 40, 700, 500), g.Bounds)
                Assert.Equal(3, g.prmSlope.idx)
                Assert.Equal(7, g.prmSlope.win_siz)
                Assert.Equal(250.0, CDbl(g.prmSlope.gap), 3)
                Assert.Equal("UTC", Globals.myTimeZone.Id)
                Assert.Equal("Distance Average", g.stpSlope.Text)
            Finally
                g.Dispose()
            End Try
        Finally
            Globals.DATA_BASE_DIR = ""
            Globals.myTimeZone = TimeZoneInfo.FindSystemTimeZoneById("Tokyo Standard Time")
        End Try
    End Sub

End Class
