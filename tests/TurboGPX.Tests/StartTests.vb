Imports Xunit
Imports Turbo_GPX

''' <summary>
''' These are start-up tests of frmMain: the empty list and child windows, toggling of the sensor
''' columns, and settings saved at close and read back at the next start.
''' </summary>
Public Class StartTests

    ' TrackGpx's three points; the first carries a heart rate (Garmin TrackPointExtension v1).
    Private Shared ReadOnly GPX As String =
        TrackGpx(ext:=Function(i) If(i = 0, "<gpxtpx:TrackPointExtension><gpxtpx:hr>120</gpxtpx:hr></gpxtpx:TrackPointExtension>", Nothing))

    <Fact>
    Public Sub Start_ShowsEmptyListAndChildWindows()
        Dim f = ShowMain()
        Try
            Assert.StartsWith("Turbo GPX", f.Text)
            ' The list has 17 columns, and the elevation column is addressed by its Globals index.
            Assert.Equal(17, f.lvwGpx.Columns.Count)
            Assert.Equal("Elevation(m)", f.lvwGpx.Columns(Globals.LVW_ELEV).Text)
            Assert.Same(f.ctxLvwGpx, f.lvwGpx.ContextMenuStrip)
            Assert.Equal(0, f.lvwGpx.Items.Count)
            Assert.NotNull(f.mapForm) : Assert.NotNull(f.walkForm) : Assert.NotNull(f.statsForm) : Assert.NotNull(f.findgpxForm)
            ' A normal start leaves BOOT_MODE at BOOT_RUN.
            Assert.Equal(Globals.BOOT_RUN, Globals.BOOT_MODE)
        Finally
            f.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub SensorColumns_DataSetsViewChecks_ViewMenuTogglesColumn()
        Dim f = OpenMainWithTrack(GPX)
        Try
            ' The file's heart rate turns the HR view on and gives its column a width. Cadence is
            ' absent from the file, so its view stays off and its column at width 0.
            Assert.True(f.mnuViewHR.Checked)                              ' HR in the file
            Assert.True(f.lvwGpx.Columns(Globals.LVW_HR).Width > 0)
            Assert.False(f.mnuViewCadence.Checked)                        ' no cadence
            Assert.Equal(0, f.lvwGpx.Columns(Globals.LVW_CAD).Width)
            f.mnuViewHR.PerformClick()                                    ' View ▸ Heart Rate hides it
            ' Messages are pumped so the click's effects are in place before the widths are read.
            Application.DoEvents()
            Assert.Equal(0, f.lvwGpx.Columns(Globals.LVW_HR).Width)
            f.mnuViewCadence.PerformClick()   ' View ▸ Cadence
            Application.DoEvents()
            ' Cadence can be shown even without data; its column then takes LVW_COL_WIDTH_SENSOR.
            Assert.True(f.mnuViewCadence.Checked)
            Assert.Equal(Globals.LVW_COL_WIDTH_SENSOR, f.lvwGpx.Columns(Globals.LVW_CAD).Width)
        Finally
            f.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub Ini_ClosingSaves_NextStartReadsLayoutSlopeTimeZoneAndMapSource()
        ' The test runs in a temporary settings folder, so the INI written at close and read at
        ' the next start belongs to this test alone.
        InFreshSettings(
            Sub()
                Try
                    Dim f = ShowMain()
                    WithModal(Sub() f.mnuFileOption.PerformClick(),   ' File ▸ Option ▸ map source
                              Sub(box)
                                  ' Map source index 1 is OpenTopoMap, as the assert below checks.
                                  DirectCast(box, frmOption).cmb_MAP.SelectedIndex = 1
                                  DirectCast(box, frmOption).btnOK.PerformClick()
                              End Sub)
                    Assert.Equal("OpenTopoMap", f.mapForm.GMC.MapProvider.Name)
                    f.SetBounds(30, 40, 700, 500)
                    ' Slope settings and time zone are set to non-default values, so a start that
                    ' read only defaults back would fail the asserts.
                    f.prmSlope.idx = Globals.SLOPE_MODE_DISTANCE : f.prmSlope.win_siz = 7 : f.prmSlope.gap = 250
                    Globals.myTimeZone = TimeZoneInfo.FindSystemTimeZoneById("UTC")
                    ' Application.Exit-style close: no question, settings saved.
                    Run(f, "frmMain_FormClosing", f, New FormClosingEventArgs(CloseReason.ApplicationExitCall, False))
                    f.Dispose()
                    ' The shared zone is reset before the second start, so a UTC reading
                    ' afterwards can only come from the saved settings.
                    Globals.myTimeZone = TimeZoneInfo.FindSystemTimeZoneById("Tokyo Standard Time")

                    Dim g = ShowMain()
                    Try
                        Assert.Equal(New Rectangle(30, 40, 700, 500), g.Bounds)
                        Assert.Equal(Globals.SLOPE_MODE_DISTANCE, g.prmSlope.idx)
                        Assert.Equal(7, g.prmSlope.win_siz)
                        ' gap is converted to Double and compared to 3 decimal places.
                        Assert.Equal(250.0, CDbl(g.prmSlope.gap), 3)
                        Assert.Equal("UTC", Globals.myTimeZone.Id)
                        Assert.Equal("Distance Average", g.stpSlope.Text)
                        Assert.Equal("OpenTopoMap", g.mapForm.GMC.MapProvider.Name)
                    Finally
                        g.Dispose()
                    End Try
                Finally
                    ' myTimeZone is global, so it is put back to Tokyo for the other tests
                    ' whatever happens.
                    Globals.myTimeZone = TimeZoneInfo.FindSystemTimeZoneById("Tokyo Standard Time")
                End Try
            End Sub)
    End Sub

End Class
