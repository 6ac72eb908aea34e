Imports Xunit
Imports Turbo_GPX
Imports GMap.NET
Imports GMap.NET.WindowsForms

Public Class MapTests

    ' Four points about 50 m apart, two in the 09:00 hour and two in the 10:00 hour (Tokyo).
    Private Shared ReadOnly GPX As String = TrackGpx({50, 55, 65, 70})

    Private Shared Function Overlay(f As frmMain, id As String) As GMapOverlay
        ' The overlay is found by Id; First throws if the map has no overlay with that Id.
        Return f.mapForm.GMC.Overlays.First(Function(o) o.Id = id)
    End Function

    <Fact>
    Public Sub MapView_ShowsTrackMarkersAndCursor_RowSelectionMovesCursor()
        Dim f = OpenMainWithTrack(GPX)
        Try
            f.mnuMapView.PerformClick()   ' Map ▸ View
            Assert.True(f.mapForm.Visible)
            Application.DoEvents()
            Dim panel = f.mapForm.GMC.Controls.OfType(Of MapToolPanel)().Single()
            Assert.True(panel.btnMCP_Ceneter.Bottom <= panel.Height)   ' the last button shown lies inside the panel
            panel.btnMCP_Down.PerformClick()
            ' The zoom label shows the whole-number zoom as two digits, and the Down button
            ' updates it.
            Assert.Equal(CInt(f.mapForm.GMC.Zoom).ToString("00"), panel.lblMCP_Zoom.Text)
            Dim track = Overlay(f, "track")
            Assert.Equal(4, track.Routes.Single().Points.Count)
            Assert.Equal(4, track.Markers.Count)
            ' Each marker's Tag is the Name of its list item, which is how a marker is tied to its
            ' row.
            Assert.Equal(f.lvwGpx.Items(2).Name, track.Markers(2).Tag)
            ' The cursor starts on the first point, at latitude 35.0.
            Assert.Equal(35.0, f.mapForm.cursorOverlay.Markers.Single().Position.Lat, 6)

            f.lvwGpx.Items(2).Selected = True
            ' The selection reaches the map through the message loop, so messages are pumped until
            ' the cursor sits on row 2 at 35.0009.
            Pump(Function() Math.Abs(f.mapForm.cursorOverlay.Markers.Last().Position.Lat - 35.0009) < 0.000001)
            Assert.Equal(35.0009, f.mapForm.cursorOverlay.Markers.Single().Position.Lat, 6)
            ' The count label shows the one-based selected row over the total number of rows.
            Assert.Equal("3 / 4", f.mapForm.lblCount.Text)

            f.ClearData(True, 0, 3, "", "")   ' Edit ▸ Clear, confirmed
            Assert.Equal("", f.mapForm.lblCount.Text)
        Finally
            f.mapForm.Dispose()
            f.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub ColorCoding_HourChange_RecolorsTrackPerHour()
        Dim f = OpenMainWithTrack(GPX)
        Try
            f.mnuMapView.PerformClick()
            ' Minutes 50, 55, 65 and 70 fall in hours 09 and 10, so segments start at rows 0 and
            ' 2. That gives two routes in different colours.
            f.mapForm.cmbColorCoding.SelectedIndex = MapColorMode.HourChange
            Assert.True(f.mapForm.renderedColorCodingActive)
            Assert.Equal({0, 2}, f.mapForm.renderedSegments.Select(Function(s) s.StartIdx).ToArray())
            Dim routes = Overlay(f, "track").Routes
            Assert.Equal(2, routes.Count)
            Assert.NotEqual(routes(0).Stroke.Color, routes(1).Stroke.Color)

            ' Switching back to None draws the track as a single route again.
            f.mapForm.cmbColorCoding.SelectedIndex = MapColorMode.None
            Assert.False(f.mapForm.renderedColorCodingActive)
            Assert.Single(Overlay(f, "track").Routes)
        Finally
            f.mapForm.Dispose()
            f.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub MapEdit_ShowsEditListWithStartAndEndPins()
        Dim f = OpenMainWithTrack(GPX)
        Try
            f.mnuMapEdit.PerformClick()   ' Map ▸ Edit
            ' While the edit list is empty, the view frames the whole track; 35.00135 is the
            ' fourth point.
            Assert.True(f.mapForm.GMC.ViewArea.Contains(New PointLatLng(35.00135, 139.0)))   ' the track, while the edit list is empty
            SetCtxRow(f, 0)
            ' SetCtxRow picks the row that the context menu acts on, so the Start pin goes on row
            ' 0 and the End pin on row 3.
            Run(f, "tsmBoundary_Click", f.tsmStartSet)   ' list context menu Start ▸ Set
            SetCtxRow(f, 3)
            Run(f, "tsmBoundary_Click", f.tsmEndSet)
            Assert.Equal("4", f.mapForm.hdft(EDIT_SET_END).SubItems(LVW_NO).Text)
            Assert.Equal(f.lvwGpx.Items(3).SubItems(LVW_TIME).Text, f.mapForm.hdft(EDIT_SET_END).SubItems(LVW_TIME).Text)   ' list's time zone
            ' The edit entry shows the time in the list's time zone, but it holds its own Tag
            ' object rather than sharing the row's.
            Assert.NotSame(f.lvwGpx.Items(3).Tag, f.mapForm.hdft(EDIT_SET_END).Tag)
            Assert.True(f.mapForm.lvwMap.Visible)
            Assert.Equal(f.lvwGpx.Columns.Count, f.mapForm.lvwMap.Columns.Count)
            Dim pins = f.mapForm.pinOverlay.Markers.Select(Function(m) m.Position.Lat).OrderBy(Function(x) x).ToArray()
            Assert.Equal(2, pins.Length)
            Assert.Equal(35.0, pins(0), 6)
            Assert.Equal(35.00135, pins(1), 6)

            ' AddPinOnMap returns a task, and Result waits for the index. The first added pin
            ' becomes row 0, numbered 1, and its marker is tagged with the item's Name.
            Dim idx = f.mapForm.AddPinOnMap(f.mapForm.lvwMap, New PointLatLng(35.0005, 139.001), True, Nothing, False).Result
            Assert.Equal(0, idx)
            Assert.Equal("1", f.mapForm.lvwMap.Items(0).SubItems(LVW_NO).Text)
            Assert.Equal(f.mapForm.lvwMap.Items(0).Name, f.mapForm.editOverlay.Markers.Single().Tag)

            ' End Reset clears the end slot and removes its pin from the pin overlay.
            Run(f, "tsmBoundary_Click", f.tsmEndReset)
            Assert.Null(f.mapForm.hdft(EDIT_SET_END))
            Assert.DoesNotContain(f.mapForm.pinOverlay.Markers, Function(m) Math.Abs(m.Position.Lat - 35.00135) < 0.000001)
        Finally
            f.mapForm.Dispose()
            f.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub EditOne_GridLatitudeMovesThePoint()
        Dim f = OpenMainWithTrack(GPX)
        Try
            f.lvwGpx.Items(1).Selected = True
            f.tsmEditNow.PerformClick()   ' list context menu ▸ Edit Now
            Dim grid = f.mapForm.dgvMapEdit
            Assert.True(grid.Visible)
            Assert.Equal(35.00045, f.mapForm.editOneOverlay.Markers.Single().Position.Lat, 6)

            ' The grid has one value column and a header cell for each field, so the Latitude row
            ' is found by its header text.
            Dim latRow = grid.Rows.Cast(Of DataGridViewRow)().First(Function(r) CStr(r.HeaderCell.Value) = "Latitude")
            latRow.Cells(0).Value = "35.5"
            ' Editing the cell moves the single edit marker right away, before OK is pressed.
            Assert.Equal(35.5, f.mapForm.editOneOverlay.Markers.Single().Position.Lat, 6)
            Assert.StartsWith("No.2 ", f.mapForm.editOneOverlay.Markers.Single().ToolTipText)

            f.mapForm.btnMapEditOK.PerformClick()   ' OK: into row No 2, distances recalculated
            Assert.Equal(35.5, f.MasterRows(1).Latitude, 6)
            Assert.StartsWith("35.5", f.lvwGpx.Items(1).SubItems(LVW_LATI).Text)
            ' Row 1 now lies about half a degree of latitude from row 0, roughly 55.6 km, hence
            ' this distance range.
            Assert.InRange(f.MasterRows(1).Distance, 55000.0, 56000.0)

            ' The 36 is typed but never confirmed, so Reset brings back the row's stored 35.5.
            latRow.Cells(0).Value = "36"
            f.mapForm.btnMapEditReset.PerformClick()   ' Reset: the row's point back into the grid
            Assert.Equal(35.5, Double.Parse(CStr(latRow.Cells(0).Value), Globalization.CultureInfo.InvariantCulture), 6)
            Assert.Equal(35.5, f.mapForm.editOneOverlay.Markers.Single().Position.Lat, 6)
        Finally
            f.mapForm.Dispose()
            f.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub Ghost_GenerateFromSecondGpx_ShowsTrackAndCursorByTime()
        Dim f = OpenMainWithTrack(GPX)
        Try
            f.mnuMapView.PerformClick()
            Dim m = f.mapForm
            Dim boxes As New List(Of String)
            ' Pressing Generate with the ghost file box empty shows one box whose caption ends in
            ' "Error".
            WithModal(Sub() m.btnGhostGenerate.PerformClick(), Sub(b)   ' empty ghost file box
                                                                     boxes.Add(b.Text)
                                                                     b.Close()
                                                                 End Sub)
            Assert.EndsWith("Error", boxes.Single())

            Dim mainName As String = GpxMeta.Load.Meta_Name
            m.txtGhostFile.Text = WriteTemp(TrackGpx({50, 60, 70, 80}, name:="Ghost"), ".gpx")   ' the same way at half the pace
            m.chkGhostTrack.Checked = True
            m.chkGhostMarker.Checked = True
            m.btnGhostGenerate.PerformClick()
            Dim ghost = m.ghostOverlay
            ' The visible ghost route reaches the last ghost point, at 35.00135.
            Assert.Equal(35.00135, ghost.Routes.Single(Function(r) r.IsVisible).Points.Max(Function(p) p.Lat), 6)
            Assert.Equal(mainName, GpxMeta.Load.Meta_Name)   ' the ghost's metadata does not replace the track's
            f.lvwGpx.Items(2).Selected = True   ' 15 min in: the ghost is halfway between its points 2 and 3
            ' Main row 2 is at minute 65. The ghost's points at minutes 60 and 70 lie at 35.00045
            ' and 35.0009, and halfway between them is 35.000675.
            Pump(Function() Math.Abs(ghost.Markers.Single(Function(k) k.IsVisible).Position.Lat - 35.000675) < 0.000001)
            Assert.Equal(35.000675, ghost.Markers.Single(Function(k) k.IsVisible).Position.Lat, 6)
        Finally
            f.mapForm.Dispose()
            f.Dispose()
        End Try
    End Sub

End Class
