Imports System.ComponentModel
Imports System.Reflection
Imports Xunit
Imports Turbo_GPX

Public Class HandlerTests

    ' Three points heading north, 1 min and about 50 m apart, climbing 5 m each.
    Private Const GPX As String =
        "<?xml version=""1.0"" encoding=""UTF-8""?>" &
        "<gpx version=""1.1"" creator=""test"" xmlns=""http://www.topografix.com/GPX/1/1""><trk><trkseg>" &
        "<trkpt lat=""35.0"" lon=""139.0""><ele>10</ele><time>2024-01-01T00:00:00Z</time></trkpt>" &
        "<trkpt lat=""35.00045"" lon=""139.0""><ele>15</ele><time>2024-01-01T00:01:00Z</time></trkpt>" &
        "<trkpt lat=""35.0009"" lon=""139.0""><ele>20</ele><time>2024-01-01T00:02:00Z</time></trkpt>" &
        "</trkseg></trk></gpx>"

    Private Shared Function TempFile(ext As String, text As String) As String
        Dim p As String = IO.Path.Combine(IO.Path.GetTempPath(), "hdl_" & Guid.NewGuid().ToString("N") & ext)
        IO.File.WriteAllText(p, text)
        Return p
    End Function

    Private Shared Function OpenMainWithTrack() As frmMain
        Dim f As New frmMain()
        f.Show()
        Application.DoEvents()
        f.OpenFileGpx(TempFile(".gpx", GPX), 3, 1, 1)
        Return f
    End Function

    ''' <summary>Calls frmMain's own (private) handler with the item as sender.</summary>
    Private Shared Sub Run(f As frmMain, handler As String, sender As Object, Optional e As EventArgs = Nothing)
        GetType(frmMain).GetMethod(handler, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(f, {sender, If(e, EventArgs.Empty)})
        Application.DoEvents()
    End Sub

    Private Shared Sub SetCtxRow(f As frmMain, row As Integer)
        GetType(frmMain).GetField("m_CtxLvwItem", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(f, f.lvwGpx.Items(row))
    End Sub

    <Fact>
    Public Sub ContextSearchMax_OnElevationColumn_JumpsToHighestRow()
        Dim f = OpenMainWithTrack()
        Try
            For i As Integer = 0 To Globals.LVW_ELEV - 1
                f.lvwGpx.Columns(i).Width = 20
            Next
            Dim cell As New Point(20 * Globals.LVW_ELEV + 5, f.lvwGpx.Items(0).Bounds.Top + 3)
            Cursor.Position = f.lvwGpx.PointToScreen(cell)
            Dim opening As New CancelEventArgs()
            Run(f, "ctxLvwGpx_Opening", f.ctxLvwGpx, opening)
            Assert.False(opening.Cancel)
            Assert.True(f.tsmSearch.Available)

            Run(f, "tsmSearch_Click", f.tsmSearchMax)
            Assert.Equal(2, f.lvwGpx.SelectedIndices(0))
        Finally
            f.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub ContextOpening_OnEmptyList_IsCancelled()
        Dim f As New frmMain()
        Try
            Dim opening As New CancelEventArgs()
            Run(f, "ctxLvwGpx_Opening", f.ctxLvwGpx, opening)
            Assert.True(opening.Cancel)
        Finally
            f.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub DragEnter_AcceptsGpx_RefusesOtherFiles()
        Dim f = OpenMainWithTrack()
        Try
            For Each c In {(".gpx", DragDropEffects.Copy), (".csv", DragDropEffects.None)}
                Dim data As New DataObject(DataFormats.FileDrop, New String() {TempFile(c.Item1, GPX)})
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
            f.prmSlope.idx = 1 : f.prmSlope.gap = 0   ' raw slope, no rest detection
            f.lvwGpx.Items(1).SubItems(Globals.LVW_NO).Text = "9"
            f.lvwGpx.Items(1).SubItems(Globals.LVW_HEAD).Text = ""
            DirectCast(f.lvwGpx.Items(1).Tag, frmMain.T_GPX_LISTITEM).Slope = 0
            Run(f, "mnuMapUpdate_Click", f.mnuMapUpdateNo)
            Run(f, "mnuMapUpdate_Click", f.mnuMapUpdateHeadimg)
            Run(f, "mnuMapUpdate_Click", f.mnuMapUpdateSlope)
            Assert.Equal("2", f.lvwGpx.Items(1).SubItems(Globals.LVW_NO).Text)
            Assert.Equal("N", f.lvwGpx.Items(1).SubItems(Globals.LVW_HEAD).Text)
            Assert.Equal("N", f.MasterRows(1).Heading)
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
            Assert.InRange(f.mapForm.GMC.Position.Lat, 35.0, 35.0009)
        Finally
            f.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub ViewHeartRate_TogglesItsColumn()
        Dim f = OpenMainWithTrack()
        Try
            Dim was As Boolean = f.mnuViewHR.Checked
            f.mnuViewHR.PerformClick()
            Application.DoEvents()
            Assert.NotEqual(was, f.mnuViewHR.Checked)
            Assert.Equal(f.mnuViewHR.Checked, f.lvwGpx.Columns(Globals.LVW_HR).Width > 0)
        Finally
            f.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub ContextItems_EditBoundarySelectionAndStatistics()
        Dim f = OpenMainWithTrack()
        Try
            Run(f, "tsmEdit_Click", f.tsmEdit)
            Assert.True(f.mapForm.Visible)

            SetCtxRow(f, 2)
            Run(f, "tsmBoundary_Click", f.tsmEndSet)
            Assert.Equal("3", f.mapForm.hdft(Globals.EDIT_SET_END).SubItems(Globals.LVW_NO).Text)
            Run(f, "tsmBoundary_Click", f.tsmEndReset)
            Assert.Null(f.mapForm.hdft(Globals.EDIT_SET_END))

            f.lvwGpx.Items(1).Selected = True
            Run(f, "tsmSelectClear_Click", f.tsmSelectClear)
            Assert.Equal(0, f.lvwGpx.SelectedItems.Count)

            Run(f, "tsmStatistics_Click", f.tsmStatistics)
            Assert.True(f.statsForm.isShow())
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
            Assert.Equal(4, f.ViewInterpMultiply)
            Assert.True(f.lvwGpx.Items.Count > 3)
        Finally
            f.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub Race_OpensTable_AndContextStartFillsStart()
        Dim f = OpenMainWithTrack()
        Try
            Run(f, "mnuMapRace_Click", f.mnuMapRace)
            Dim race = Application.OpenForms.OfType(Of frmRace)().Single()
            Assert.Equal(121, race.lvwUnits(race.IDX_MY_GPX).Items.Count)   ' 2 min at 1 s

            SetCtxRow(f, 2)
            Run(f, "tsmRaceStart_Click", f.tsmRaceStart)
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
            w.ChangeStreetView(True)
            w.InzPlay(frmWalk.PLAY_MANUAL)   ' shows row 0
            w.ManualTick()                   ' steps to row 1
            Application.DoEvents()

            Dim pt = DirectCast(f.lvwGpx.Items(1).Tag, frmMain.T_GPX_LISTITEM)
            Dim heading As Double = If(Double.IsNaN(pt.HeadingDeg), 0, pt.HeadingDeg)
            Assert.Equal(w.BuildStreetViewUrl(pt.Latitude, pt.Longitude, heading, w.Pitch, w.Fov), w.GetCurrentGoogleMapsUrl())
            Assert.Equal(1, f.lvwGpx.SelectedIndices(0))
            Dim first, last As Integer
            Assert.True(w.GetStatsWalkRange(first, last))
            Assert.Equal({0, 1}, {first, last})
            w.StopPlayback()
        Finally
            f.Dispose()
        End Try
    End Sub

End Class
