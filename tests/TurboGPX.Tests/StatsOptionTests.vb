Imports Xunit
Imports Turbo_GPX

Public Class StatsOptionTests

    ' Three points 1 min and about 50 m apart, climbing 5 m each.
    Private Const GPX As String =
        "<?xml version=""1.0"" encoding=""UTF-8""?>" &
        "<gpx version=""1.1"" creator=""test"" xmlns=""http://www.topografix.com/GPX/1/1""><trk><trkseg>" &
        "<trkpt lat=""35.0"" lon=""139.0""><ele>10</ele><time>2024-01-01T00:00:00Z</time></trkpt>" &
        "<trkpt lat=""35.00045"" lon=""139.0""><ele>15</ele><time>2024-01-01T00:01:00Z</time></trkpt>" &
        "<trkpt lat=""35.0009"" lon=""139.0""><ele>20</ele><time>2024-01-01T00:02:00Z</time></trkpt>" &
        "</trkseg></trk></gpx>"

    Private Shared Function OpenMainWithTrack() As frmMain
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), "stats_" & Guid.NewGuid().ToString("N") & ".gpx")
        IO.File.WriteAllText(path, GPX)
        Dim f As New frmMain()
        f.Show()
        Pump(Function() Not AppInputBlocker.IsBlocked())   ' Shown ends the start-up block
        f.prmSlope.idx = 0   ' all zeros, so a later change of method shows in the slopes
        f.OpenFileGpx(path, 3, 1, 1)   ' File ▸ Open ▸ New
        Return f
    End Function

    Private Shared Sub Pump(until As Func(Of Boolean))
        Dim sw = Diagnostics.Stopwatch.StartNew()
        While Not until() AndAlso sw.ElapsedMilliseconds < 5000
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
    End Sub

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
            Pump(Function() StatsRow(f, "Data") IsNot Nothing)
            Assert.True(f.statsForm.isShow())
            Assert.Equal("00:02:00.000", StatsRow(f, "Data").SubItems(4).Text)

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
        Dim f = OpenMainWithTrack()
        Dim oldTz = Globals.myTimeZone
        Dim utcId As String = Nothing
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               Dim dlg = Application.OpenForms.OfType(Of frmOption)().FirstOrDefault()
                               If dlg Is Nothing Then Exit Sub
                               t.Stop()
                               Dim utc = dlg.cmbTimeZone.Items.OfType(Of TimeZoneInfo)().First(Function(z) z.BaseUtcOffset = TimeSpan.Zero AndAlso z.Id <> oldTz.Id)
                               utcId = utc.Id
                               dlg.cmbTimeZone.SelectedItem = utc
                               dlg.cmbSlope.SelectedIndex = 1   ' raw
                               dlg.nudGap.Value = 0             ' no rest detection
                               dlg.btnOK.PerformClick()
                           End Sub
        Try
            f.mnuEditReCalc.Checked = True
            t.Start()
            f.mnuFileOption.PerformClick()   ' File ▸ Option, modal until the timer presses OK
            Assert.Equal(utcId, Globals.myTimeZone.Id)
            Assert.Equal("2024-01-01 00:01:00.000", f.lvwGpx.Items(1).SubItems(LVW_TIME).Text)
            Assert.Equal(1, f.prmSlope.idx)
            Assert.InRange(CType(f.lvwGpx.Items(1).Tag, frmMain.T_GPX_LISTITEM).Slope, 9.0, 11.0)   ' 5 m over ~50 m
        Finally
            t.Dispose()
            Globals.myTimeZone = oldTz
            f.Dispose()
        End Try
    End Sub
End Class
