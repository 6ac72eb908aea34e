Imports Xunit
Imports Turbo_GPX

''' <summary>
''' Tests of the statistics window and of the options dialog's time zone and slope settings.
''' </summary>
Public Class StatsOptionTests

    ''' <summary>
    ''' This finds the stats row whose second column holds name, or returns Nothing, so that Pump
    ''' can wait for the row to appear.
    ''' </summary>
    Private Shared Function StatsRow(f As frmMain, name As String) As ListViewItem
        For Each it As ListViewItem In f.statsForm.lvwStats.Items
            If it.SubItems(1).Text = name Then Return it
        Next
        Return Nothing
    End Function

    <Fact>
    Public Sub MapStatistics_ShowsWholeTrack_ThenTheSelection()
        Dim f = OpenMainWithTrack()
        Try
            f.mnuMapStats.PerformClick()   ' Map ▸ Statistics
            ' The Data row may not exist right after the click, so messages are pumped until it
            ' does.
            Pump(Function() StatsRow(f, "Data") IsNot Nothing)
            Assert.True(f.statsForm.isShow())
            ' The whole track runs from minute 0 to minute 2, so column 4 shows 2 minutes.
            Assert.Equal("00:02:00.000", StatsRow(f, "Data").SubItems(4).Text)

            ' Rows 0 and 1 span one minute and one of the two gaps, so the selection's value in
            ' column 3 must be below the whole track's.
            f.lvwGpx.Items(0).Selected = True
            f.lvwGpx.Items(1).Selected = True
            Pump(Function() StatsRow(f, "Select") IsNot Nothing)
            Dim sel = StatsRow(f, "Select")
            Assert.NotNull(sel)
            Assert.Equal("00:01:00.000", sel.SubItems(4).Text)
            Assert.True(Double.Parse(sel.SubItems(3).Text, Globalization.CultureInfo.InvariantCulture) <
                        Double.Parse(StatsRow(f, "Data").SubItems(3).Text, Globalization.CultureInfo.InvariantCulture))
        Finally
            f.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub FileOption_Ok_ChangesTimeZoneAndSlopeMethod()
        Dim f = ShowMain()
        f.prmSlope.idx = SLOPE_MODE_NONE   ' all zeros, so a later change of method shows in the slopes
        f.OpenFileGpx(WriteTemp(TrackGpx(), ".gpx"), 3, 1, 1)
        Dim oldTz = Globals.myTimeZone
        Dim utcId As String = Nothing
        Try
            ' Re-calculation is turned on before the options change; the slope checks below expect
            ' the list recomputed after OK.
            f.mnuEditReCalc.Checked = True
            ' File ▸ Option, modal until the timer presses OK.
            WithModal(Sub() f.mnuFileOption.PerformClick(),
                      Sub(box)
                          Dim dlg = DirectCast(box, frmOption)
                          ' This takes the first zero-offset zone that differs from the current
                          ' one, so the change is visible. In January such a zone shows UTC time,
                          ' so row 1 reads 00:01.
                          Dim utc = dlg.cmbTimeZone.Items.OfType(Of TimeZoneInfo)().First(Function(z) z.BaseUtcOffset = TimeSpan.Zero AndAlso z.Id <> oldTz.Id)
                          utcId = utc.Id
                          dlg.cmbTimeZone.SelectedItem = utc
                          dlg.cmbSlope.SelectedIndex = SLOPE_MODE_RAW   ' raw
                          dlg.nudGap.Value = 0             ' no rest detection
                          dlg.btnOK.PerformClick()
                      End Sub)
            Assert.Equal(utcId, Globals.myTimeZone.Id)
            Assert.Equal("2024-01-01 00:01:00.000", f.lvwGpx.Items(1).SubItems(LVW_TIME).Text)
            Assert.Equal(SLOPE_MODE_RAW, f.prmSlope.idx)
            Assert.InRange(CType(f.lvwGpx.Items(1).Tag, frmMain.T_GPX_LISTITEM).Slope, 9.0, 11.0)   ' 5 m over ~50 m

            ' Distance average over 100 m: 10 m up over the first two gaps.
            WithModal(Sub() f.mnuFileOption.PerformClick(),
                      Sub(box)
                          Dim dlg = DirectCast(box, frmOption)
                          dlg.cmbSlope.SelectedIndex = SLOPE_MODE_DISTANCE
                          dlg.nudDistance.Value = 100
                          dlg.btnOK.PerformClick()
                      End Sub)
            ' With distance averaging, row 0 takes the rise over the 100 m ahead of it, about 10
            ' %.
            Assert.InRange(CType(f.lvwGpx.Items(0).Tag, frmMain.T_GPX_LISTITEM).Slope, 9.0, 11.0)
        Finally
            ' The zone is restored because myTimeZone is shared by all tests.
            Globals.myTimeZone = oldTz
            f.Dispose()
        End Try
    End Sub
End Class
