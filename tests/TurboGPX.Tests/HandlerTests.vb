Imports System.ComponentModel
Imports Xunit
Imports Turbo_GPX

Public Class HandlerTests

    <Fact>
    Public Sub ContextMenu_EmptyListCancelled_SearchMaxOnElevation_SelectClear()
        Dim f = ShowMain()
        Try
            Dim opening As New CancelEventArgs()
            ' Run calls the named handler on the form. With no rows loaded, the context menu
            ' cancels its own opening.
            Run(f, "ctxLvwGpx_Opening", f.ctxLvwGpx, opening)
            Assert.True(opening.Cancel)

            f.OpenFileGpx(WriteTemp(TrackGpx(), ".gpx"), 3, 1, 1)
            ' Columns 100 px wide, the list scrolled 485 px right: a right-click on Elevation.
            For i As Integer = 0 To f.lvwGpx.Columns.Count - 1
                f.lvwGpx.Columns(i).Width = 100
            Next
            Application.DoEvents()
            ' The ListView's non-public horizontal scrollbar is read by reflection, so the scroll
            ' offset can be set directly.
            Dim hScroll = GetType(ListView).GetField("h_scroll", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)   ' Mono's
            DirectCast(hScroll.GetValue(f.lvwGpx), ScrollBar).Value = 485
            Application.DoEvents()
            ' The x position is the left edge of the Elevation column (LVW_ELEV columns of 100 px
            ' each), minus the 485 px scroll, plus 5 px into the cell. The y position is 3 px into
            ' the first row; the real cursor is moved there before the handler runs.
            Dim cell As New Point(100 * Globals.LVW_ELEV - 485 + 5, f.lvwGpx.Items(0).Bounds.Top + 3)
            Cursor.Position = f.lvwGpx.PointToScreen(cell)
            opening = New CancelEventArgs()
            Run(f, "ctxLvwGpx_Opening", f.ctxLvwGpx, opening)
            Assert.False(opening.Cancel)
            ' tsmSearch is shown because the column under the cursor is one the search entries can
            ' work on.
            Assert.True(f.tsmSearch.Available)

            Run(f, "tsmSearch_Click", f.tsmSearchMax)
            ' Search Max over Elevation selects row 2, which has the highest of the three
            ' elevations.
            Assert.Equal(2, f.lvwGpx.SelectedIndices(0))
            Run(f, "tsmSelectClear_Click", f.tsmSelectClear)
            Assert.Equal(0, f.lvwGpx.SelectedItems.Count)
        Finally
            f.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub EditDelete_Confirmed_RemovesRowAndRecalculatesDistance()
        Dim f = OpenMainWithTrack()
        Try
            f.lvwGpx.Items(0).Selected = True
            WithModal(Sub() f.mnuEditDelete.PerformClick(),   ' Edit ▸ Delete asks; the timer answers Yes
                      Sub(box) box.Controls.OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = "Yes").PerformClick())
            Assert.Equal(2, f.lvwGpx.Items.Count)
            ' The remaining rows are numbered from 1 again, and distances restart from the new
            ' first point.
            Assert.Equal("1", f.lvwGpx.Items(0).SubItems(Globals.LVW_NO).Text)
            Assert.Equal(0.0, f.MasterRows(0).Distance, 6)
            Assert.InRange(f.MasterRows(1).Distance, 49.5, 50.5)   ' was about 100 m before the delete
            Assert.Equal("", f.mapForm.lblCount.Text)   ' the map's "n / total" no longer names the deleted row
        Finally
            f.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub DragEnter_AcceptsGpx_RefusesOtherFiles()
        Dim f = ShowMain()
        Try
            ' The same GPX content is written under two extensions, so only the file name decides
            ' the result: .gpx gives Copy and .csv gives None.
            For Each c In {(".gpx", DragDropEffects.Copy), (".csv", DragDropEffects.None)}
                Dim data As New DataObject(DataFormats.FileDrop, New String() {WriteTemp(TrackGpx(), c.Item1)})
                ' The allowed effects are All and the current effect is None, so the handler must
                ' set Effect itself.
                Dim e As New DragEventArgs(data, 0, 0, 0, DragDropEffects.All, DragDropEffects.None)
                Run(f, "lvwGpx_DragEnter", f.lvwGpx, e)
                Assert.Equal(c.Item2, e.Effect)
            Next
        Finally
            f.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub EditReCalc_TurnedOn_RecalculatesDistances()
        Dim f = OpenMainWithTrack()
        Try
            ' The item starts unchecked and row 2's distance is zeroed, so only a recalculation
            ' can bring back the roughly 100 m.
            f.mnuEditReCalc.Checked = False
            f.MasterRows(2).Distance = 0
            f.mnuEditReCalc.PerformClick()   ' CheckOnClick: the click flips it, then the handler runs
            Application.DoEvents()
            Assert.True(f.mnuEditReCalc.Checked)
            Assert.InRange(f.MasterRows(2).Distance, 95.0, 105.0)
        Finally
            f.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub MapUpdate_RenumbersRecomputesHeadingAndSlope()
        Dim f = OpenMainWithTrack()
        Try
            f.prmSlope.idx = Globals.SLOPE_MODE_RAW : f.prmSlope.gap = 0   ' raw slope, no rest detection
            ' Row 1's number, heading text and slope are spoiled on purpose, so each of the three
            ' update entries has something to restore.
            f.lvwGpx.Items(1).SubItems(Globals.LVW_NO).Text = "9"
            f.lvwGpx.Items(1).SubItems(Globals.LVW_HEAD).Text = ""
            DirectCast(f.lvwGpx.Items(1).Tag, frmMain.T_GPX_LISTITEM).Slope = 0
            Run(f, "mnuMapUpdate_Click", f.mnuMapUpdateNo)
            Run(f, "mnuMapUpdate_Click", f.mnuMapUpdateHeadimg)
            Run(f, "mnuMapUpdate_Click", f.mnuMapUpdateSlope)
            Assert.Equal("2", f.lvwGpx.Items(1).SubItems(Globals.LVW_NO).Text)
            ' The track moves north in latitude only, so the heading is N.
            Assert.Equal("N", f.lvwGpx.Items(1).SubItems(Globals.LVW_HEAD).Text)
            Assert.Equal("N", f.MasterRows(1).Heading)
            ' The slope is about 10 %: the elevation rises 5 m, from 10 to 15, over about 50 m.
            Assert.InRange(f.MasterRows(1).Slope, 9.0, 11.0)
        Finally
            f.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub MapAdjust_ShowsMapOverTheTrack()
        Dim f = OpenMainWithTrack()
        Try
            Run(f, "mnuMapAds_Click", f.mnuMapAds)
            Assert.True(f.mapForm.Visible)
            ' The map centre falls within the track's latitude span, from 35.0 to 35.0009.
            Assert.InRange(f.mapForm.GMC.Position.Lat, 35.0, 35.0009)
        Finally
            f.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub ToolInterpolationX4_IsJoined()
        Dim f = OpenMainWithTrack()
        Try
            f.mnuToolVIx4.PerformClick()
            Application.DoEvents()
            ' The x4 item sets the multiplier to 4, and the list gains interpolated rows between
            ' the original three.
            Assert.Equal(4, f.ViewInterpMultiply)
            Assert.True(f.lvwGpx.Items.Count > 3)
        Finally
            f.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub Race_OpensTable_AndContextStartFillsStart()
        ' The replacement adds a name and a desc right after the first point's elevation.
        Dim f = OpenMainWithTrack(TrackGpx().Replace("<ele>10</ele>", "<ele>10</ele><name>Start</name><desc>Gate</desc>"))
        Try
            Run(f, "mnuMapRace_Click", f.mnuMapRace)
            Dim race = Application.OpenForms.OfType(Of frmRace)().Single()
            Dim units = race.lvwUnits(race.IDX_MY_GPX)
            Assert.Equal(121, units.Items.Count)   ' 2 min at 1 s
            Assert.Equal("1", units.Items(0).SubItems(Globals.LVW_NO).Text)
            Assert.Equal("Start", units.Items(0).SubItems(Globals.LVW_LABL).Text)
            Assert.Equal("Gate", units.Items(0).SubItems(Globals.LVW_DESC).Text)

            ' SetCtxRow makes row 2 the context menu's row, and Race Start copies that row's
            ' latitude into the race form.
            SetCtxRow(f, 2)
            Run(f, "tsmRaceStart_Click", f.tsmRaceStart)
            ' The D suffix is needed because NumericUpDown.Value is a Decimal.
            Assert.Equal(35.0009D, race.nudStartLat.Value)
            race.Close()
        Finally
            f.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub Walk_StepsStreetViewAndMainListFollows()
        Dim f = OpenMainWithTrack()
        Try
            f.ShowWalk()
            Dim w As frmWalk = f.walkForm
            ' Street View is on and reversed, with manual play, so each Play click moves on by one
            ' row.
            w.ChangeStreetView(True)
            w.chkWalkSTVReverse.Checked = True   ' Reverse View
            w.chkPlayMan.Checked = True
            w.btnPlay.PerformClick()   ' shows row 0
            w.btnPlay.PerformClick()   ' steps to row 1
            Application.DoEvents()

            Dim pt = DirectCast(f.lvwGpx.Items(1).Tag, frmMain.T_GPX_LISTITEM)
            ' The reversed view turns the heading by 180°. A NaN heading counts as 0, and Mod
            ' keeps the result within 0 to 360.
            Dim heading As Double = (If(Double.IsNaN(pt.HeadingDeg), 0, pt.HeadingDeg) + 180.0R) Mod 360.0R
            Assert.Equal(w.BuildStreetViewUrl(pt.Latitude, pt.Longitude, heading, w.Pitch, w.Fov), w.GetCurrentGoogleMapsUrl())
            Assert.Equal(1, f.lvwGpx.SelectedIndices(0))
            Dim first, last As Integer
            ' The walked range so far covers rows 0 and 1.
            Assert.True(w.GetStatsWalkRange(first, last))
            Assert.Equal({0, 1}, {first, last})
            w.StopPlayback()

            ' Map only, timed: Play shows the start row, the selected one, and waits before the next.
            w.ChangeStreetView(False)
            w.chkPlayMan.Checked = False
            w.btnPlay.PerformClick()
            Application.DoEvents()
            ' With timed play, the first Play click leaves row 1, the row selected earlier,
            ' selected in the main list.
            Assert.Equal(1, f.lvwGpx.SelectedIndices(0))
            w.StopPlayback()
        Finally
            f.Dispose()
        End Try
    End Sub

End Class
