Imports GMap.NET
Imports GMap.NET.WindowsForms

''' <summary>
''' Map window: the track of the main list (view, mode 0), the map-edit list (edit, mode 1) and
''' the one-point grid (edit one, mode 2), with cursor, HUD, chart, colour coding, ghost and photo
''' overlays. It lives hidden from start-up until exit; the work is done by the Map*, Ghost*,
''' Photo* and Chart modules, this form only joins them to its controls.
''' </summary>
Public Class frmMap

    Public MainForm As frmMain
    Public MAP_MODE As Integer = MAP_MODE_NONE
    Public isExpand As Boolean = EXPAND_YES
    Public isAppExit As Boolean = False

    ' Overlays, bottom to top in OVERLAY_ORDER.
    Private trackOverlay As New GMapOverlay("track")
    Public editOverlay As New GMapOverlay("edit")
    Public pinOverlay As New GMapOverlay("@in")
    Public editOneOverlay As New GMapOverlay("editone")
    Public ghostOverlay As New GMapOverlay("ghost")
    Public photoPosOverlay As New GMapOverlay("photopos")
    Public photoOverlay As New GMapOverlay("photo")
    Public cursorOverlay As New GMapOverlay("cursor")
    Private Shared ReadOnly OVERLAY_ORDER As String() = {"track", "edit", "@in", "editone", "distance_circle", "ghost", "photopos", "photo", "cursor"}

    Public CPM As CursorPinManager
    ''' <summary>Start (EDIT_SET_START) and end (EDIT_SET_END) rows of the map-edit section.</summary>
    Public hdft(1) As ListViewItem

    Public GhostStartLine As GhostManagerModule.T_GHOST_LINE
    Public GhostGoalLine As GhostManagerModule.T_GHOST_LINE
    Public GhostAfterGoalStep As Integer
    Public GhostJsonData As GhostJsonModule.T_GHOST_JSON_FILE
    Public GhostJsonEnabled As Boolean
    Public GhostJsonLoaded As Boolean

    ''' <summary>True while the track is drawn colour-coded in renderedSegments.</summary>
    Public renderedColorCodingActive As Boolean
    Public renderedSegments As New List(Of TimeSegment)
    Private segColors As New List(Of Integer)
    Private colorRule As ColorRuleJsonIO.ColorRule

    ''' <summary>A stretch of the track in list indices, as coloured on the map.</summary>
    Public Class TimeSegment
        Public Text As String
        Public StartIdx As Integer
        Public EndIdx As Integer
    End Class

    Private trackLvw As ListView
    Private trackMarkers As Boolean = True
    Private chartPoints As New List(Of GpxPoint)
    Private hud As MapHUD
    Private ghostHud As TextHUD
    Private toolPanel As MapToolPanel

    ' Track markers above this count are thinned by GpxProcessed.
    Private Const MAP_MARKER_LIMIT As Integer = 2000
    ' Edit modes: the mouse button and click count that add a point (Globals.ADDMAP_*).
    Private Const ADD_MAP_BUTTON As Integer = ADDMAP_LEFT_BUTTON
    Private Const ADD_MAP_CLICK As Integer = ADDMAP_DOUBLE_CLICK

    Private ReadOnly MENU_TABLE_MAP As New List(Of MenuTable.T_MENU_CTRL) From {
        New MenuTable.T_MENU_CTRL(0, MenuTable.USE_YES, "mnuMapToolLinkPhotoGo", "Link Photos", MenuTable.MENU_LVL_TRIAL, MenuTable.TAG_YES)
    }

    Public Sub New(main As frmMain)
        InitializeComponent()
        Me.AutoScaleMode = Globals.SCALE_MODE
        MainForm = main

        For Each ov In {trackOverlay, editOverlay, pinOverlay, editOneOverlay, ghostOverlay, photoPosOverlay, photoOverlay, cursorOverlay}
            GMC.Overlays.Add(ov)
        Next
        GMapOverlaySortModule.SortOverlaysById(GMC, OVERLAY_ORDER)
        GMC.Position = New PointLatLng(DEFAULT_LATI, DEFAULT_LONG)
        GMC.Zoom = ZOOM_DEFAULT

        CPM = New CursorPinManager(Function() MainForm.lvwGpx.Items.Count,
                                   Function(i)
                                       Dim g = RowData(MainForm.lvwGpx, i)
                                       Return If(g Is Nothing, (Double.NaN, Double.NaN), (g.Latitude, g.Longitude))
                                   End Function,
                                   Function(i) RowData(MainForm.lvwGpx, i)?.Heading,
                                   Function() txtPinCursor.Text, GMC)
        MapEditOneMarker.AttachDgv(dgvMapEdit, editOneOverlay)
        tbrGhostPin.Value = 128
        MainForm.SetupListViewColumns(lvwMap)
        For Each m In [Enum].GetNames(GetType(MapColorMode))
            cmbColorCoding.Items.Add(m)
        Next
        cmbColorCoding.SelectedIndex = DEFAULT_COLOR_CODING
        cmbGhostHUDPos.SelectedIndex = TextHUD.PANEL_POS1_LEFT_BOTTOM

        ' HUDs and tool panel sit inside the map.
        hud = New MapHUD()
        hud.MapHUD_Init(GMC)
        hud.SetPanelSide(GMC, MapHUD.PANEL_POS_RIGHT)
        ghostHud = New TextHUD(24, 1, Nothing, Color.White, Color.Black, 160, 0, Color.Black, 255, True)
        ghostHud.InitHUD(GMC)
        toolPanel = New MapToolPanel()
        toolPanel.InitMapToolPanel(Me, GMC)
        ChartDrawModule.setup_chart_common(chtMap)

        If Not String.IsNullOrEmpty(MainForm.INI_FileName) AndAlso IO.File.Exists(MainForm.INI_FileName) Then
            MainForm.LoadFormLayout(MainForm.INI_FileName, Me, lvwMap, "MAP")
            LoadParam(MainForm.INI_FileName)
        Else
            MapSourceRegistry.ApplyMapSource(GMC, "OSM")
        End If
        ModeChange(MAP_MODE_VIEW)
    End Sub

    Private Shared Function RowData(lvw As ListView, i As Integer) As frmMain.T_GPX_LISTITEM
        If lvw Is Nothing OrElse i < 0 OrElse i >= lvw.Items.Count Then Return Nothing
        Return TryCast(lvw.Items(i).Tag, frmMain.T_GPX_LISTITEM)
    End Function

#Region "Window, mode, settings"

    Private Sub LoadParam(iniFName As String)
        Dim ini As New iniFile(iniFName)
        Const s As String = "MAP"
        isExpand = ini.ReadValueBool(s, "expand", EXPAND_YES)
        cmbColorCoding.SelectedIndex = Math.Max(0, Math.Min(cmbColorCoding.Items.Count - 1, ini.ReadValueInt(s, "colorcoding", DEFAULT_COLOR_CODING)))
        chkMapViewHeadingUp.Checked = ini.ReadValueBool(s, "headingup", False)
        nudViewTrackWidth.Value = Math.Max(nudViewTrackWidth.Minimum, Math.Min(nudViewTrackWidth.Maximum, ini.ReadValueInt(s, "trackwidth", DEFAULT_TRACK_WIDTH)))
        For Each t In {txtPinCursor, txtPinStart, txtPinEnd, txtPinEdit, txtPinPhoto, txtGhostPin}
            t.Text = ini.ReadValueString(s, t.Name, "")
        Next
        cmbGhostHUDPos.SelectedIndex = Math.Max(0, Math.Min(cmbGhostHUDPos.Items.Count - 1, ini.ReadValueInt(s, "ghosthudpos", TextHUD.PANEL_POS1_LEFT_BOTTOM)))
        If Not MapSourceRegistry.ApplyMapSource(GMC, ini.ReadValueString(s, "source", "OSM")) Then MapSourceRegistry.ApplyMapSource(GMC, "OSM")
    End Sub

    ''' <summary>Saves the map settings to section "MAP" (the layout is saved by frmMain).</summary>
    Public Function SaveParam(iniFName As String) As UInt32
        Dim ini As New iniFile(iniFName)
        Const s As String = "MAP"
        ini.WriteValueBool(s, "expand", isExpand)
        ini.WriteValueInt(s, "colorcoding", cmbColorCoding.SelectedIndex)
        ini.WriteValueBool(s, "headingup", chkMapViewHeadingUp.Checked)
        ini.WriteValueInt(s, "trackwidth", CInt(nudViewTrackWidth.Value))
        For Each t In {txtPinCursor, txtPinStart, txtPinEnd, txtPinEdit, txtPinPhoto, txtGhostPin}
            ini.WriteValueString(s, t.Name, t.Text)
        Next
        ini.WriteValueInt(s, "ghosthudpos", cmbGhostHUDPos.SelectedIndex)
        If GMC.MapProvider IsNot Nothing Then ini.WriteValueString(s, "source", GMC.MapProvider.Name)
        Return 0
    End Function

    ''' <summary>The tool panel is laid out once shown: on the hidden form no button is Visible, so none would get a slot.</summary>
    Private Sub frmMap_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        toolPanel.SetPanelSide(GMC, MapToolPanel.PANEL_POS_LEFT)
    End Sub

    ''' <summary>A user close only hides the window; it closes for real at application exit.</summary>
    Private Sub frmMap_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If isAppExit OrElse e.CloseReason <> CloseReason.UserClosing Then Return
        e.Cancel = True
        Me.Hide()
    End Sub

    Public Function isShow() As Boolean
        Return Me.Visible
    End Function

    ''' <summary>Visible on screen; a minimised window counts only when flgMinimized is True.</summary>
    Public Function IsShowing(flgMinimized As Boolean) As Boolean
        Return Me.Visible AndAlso (flgMinimized OrElse Me.WindowState <> FormWindowState.Minimized)
    End Function

    ''' <summary>Switches the side panel and the overlays to view (0), edit (1) or edit one (2).</summary>
    Public Sub ModeChange(MapMode As Integer)
        MAP_MODE = MapMode
        lvwMap.Visible = (MapMode = MAP_MODE_EDIT)
        dgvMapEdit.Visible = (MapMode = MAP_MODE_EDITONE)
        btnMapEditOK.Visible = (MapMode = MAP_MODE_EDITONE)
        btnMapEditReset.Visible = (MapMode = MAP_MODE_EDITONE)
        If MapMode <> MAP_MODE_VIEW Then cursorOverlay.Markers.Clear()
        If MapMode <> MAP_MODE_EDIT Then
            MapEditMarkersDirect.ClearAll(editOverlay)
            pinOverlay.Markers.Clear()
        End If
        If MapMode <> MAP_MODE_EDITONE Then MapEditOneMarker.RemoveMarker()
        Me.Text = "Map - " & {"View", "Edit", "Edit One"}(Math.Max(0, Math.Min(2, MapMode)))
        UpdateHeadingUpControl()
    End Sub

    Public Sub CtrlSidePanel(expand As Boolean)
        isExpand = expand
        pnlSide.Visible = expand
    End Sub

    Public Sub UpdateListViewCount(rowNo As Integer, total As Integer)
        lblCount.Text = If(rowNo > 0, $"{rowNo} / {total}", "")
    End Sub

    Public Function AllowMapMenu(item As ToolStripItem) As Boolean
        Return MenuTable.AllowMenu(MENU_TABLE_MAP, item, LicenseManager.LICENSE_MODE)
    End Function

#End Region

#Region "Track"

    ''' <summary>
    ''' Draws lvw's track (route, and in view mode its markers when flgMarker), the chart and, in
    ''' the edit modes, the edit list or the one-point grid. flgMC fits the map to the track (not with /FAJ).
    ''' </summary>
    Public Sub ShowGpxData(lvw As ListView, flgMarker As Boolean, progress As Action(Of Integer, String, Boolean, String), flgMC As Boolean)
        Const msg As String = "Drawing Map"
        progress?.Invoke(0, msg, False, "MAIN")
        trackLvw = lvw
        trackMarkers = flgMarker
        chartPoints = GpxViewBase.GetSnapshot(lvw).Select(Function(g, i) GpxPoint.FromDomain(g, i + 1)).ToList()
        ChartDrawModule.DrawGpxChart(chartPoints, chtMap, ChartDrawModule.CHART_SLOT1_DEFAULT_KIND, DEFAULT_SLOPE_CHART_MIN, DEFAULT_SLOPE_CHART_MAX, 0)
        progress?.Invoke(30, msg, False, "MAIN")
        ColorCodinChenge(cmbColorCoding.SelectedIndex)
        progress?.Invoke(70, msg, False, "MAIN")

        Select Case MAP_MODE
            Case MAP_MODE_VIEW
                Dim idx As Integer = If(lvw.SelectedIndices.Count > 0, lvw.SelectedIndices(0), 0)
                CPM.SetCursorMarkerEX(idx, cursorOverlay, -1, False, True, Nothing, Nothing, MapMarkerManager.MARKER_ID_CURSOR, GetUidByIndex(idx))
            Case MAP_MODE_EDIT
                MapEditMarkersDirect.RebuildAllFromListView(lvwMap, editOverlay)
                MapEditPinManager.ShowEditBoundaryPins(Me)
            Case MAP_MODE_EDITONE
                FillEditOne(lvw)
        End Select
        If flgMC AndAlso Not Globals.flgSkipAutoAdjust Then AdjustMapView(GMC, True)
        GMC.Refresh()
        progress?.Invoke(100, msg, False, "MAIN")
    End Sub

    ''' <summary>
    ''' Routes per colour segment and, in view mode, ring markers (thinned for large tracks) that
    ''' carry their row's Name.
    ''' </summary>
    Private Sub DrawTrack()
        trackOverlay.Routes.Clear()
        trackOverlay.Markers.Clear()
        Dim lvw = trackLvw
        If lvw Is Nothing OrElse lvw.Items.Count = 0 Then Return
        Dim n As Integer = lvw.Items.Count
        Dim lat(n - 1), lng(n - 1) As Double
        Dim col(n - 1) As Color
        For i = 0 To n - 1
            Dim g = RowData(lvw, i)
            lat(i) = If(g Is Nothing, Double.NaN, g.Latitude)
            lng(i) = If(g Is Nothing, Double.NaN, g.Longitude)
        Next

        Dim segs = If(renderedColorCodingActive, renderedSegments, New List(Of TimeSegment) From {New TimeSegment With {.StartIdx = 0, .EndIdx = n - 1}})
        Dim width As Single = CSng(nudViewTrackWidth.Value)
        For s = 0 To segs.Count - 1
            Dim c As Color = ColorPaletteManager.GetPaletteColor(If(renderedColorCodingActive, segColors(s), 0))
            Dim pts As New List(Of PointLatLng)
            ' Each route runs on to the next segment's first point, so the track has no gaps.
            For i = segs(s).StartIdx To Math.Min(n - 1, segs(s).EndIdx + 1)
                If i <= segs(s).EndIdx Then col(i) = c
                If Not Double.IsNaN(lat(i)) Then pts.Add(New PointLatLng(lat(i), lng(i)))
            Next
            trackOverlay.Routes.Add(New GMapRoute(pts, "track" & s) With {.Stroke = New Pen(c, width)})
        Next

        If MAP_MODE <> MAP_MODE_VIEW OrElse Not trackMarkers Then Return
        GpxProcessed.EnsureInitialized(n)
        GpxProcessed.SetGeoSource(lat, lng)
        If n > MAP_MARKER_LIMIT Then GpxProcessed.ApplyDecimate(New DecimatePolicy(DecimateMode.Limit, MAP_MARKER_LIMIT), "")
        For Each i In GpxProcessed.GetVisibleView().Enumerate()
            If Double.IsNaN(lat(i)) Then Continue For
            Dim mk = GMapRingMarkers.AddRingMarker(trackOverlay, lat(i), lng(i), col(i), MapEditMarkersDirect._radius, MapEditMarkersDirect._ringWidth,
                                                   MapEditMarkersDirect._drawBorder, MapEditMarkersDirect._borderColor, MapEditMarkersDirect._addCenterCross, MapEditMarkersDirect._crossColor)
            mk.Tag = lvw.Items(i).Name
            mk.ToolTipText = PinBitmapFactory.MakeMarkerTips(i, lat(i), lng(i))
            mk.ToolTipMode = MarkerTooltipMode.OnMouseOver
        Next
    End Sub

    ''' <summary>Clears the track, cursor, HUD, chart and photo pin; track markers only when flgMarker.</summary>
    Public Sub MapClearAll(flgMarker As Boolean)
        trackOverlay.Routes.Clear()
        If flgMarker Then trackOverlay.Markers.Clear()
        cursorOverlay.Markers.Clear()
        trackLvw = Nothing
        chartPoints.Clear()
        renderedSegments = New List(Of TimeSegment)
        renderedColorCodingActive = False
        PhotoPosMarkerController.ClearPhotoPosMarker(Me)
        ChartDrawModule.ClearChartData(chtMap)
        hud?.MapHUD_Clear()
        UpdateListViewCount(0, 0)
        GMC.Refresh()
    End Sub

    Public Function GetUidByIndex(index As Integer) As String
        If index < 0 OrElse index >= MainForm.lvwGpx.Items.Count Then Return ""
        Return MainForm.lvwGpx.Items(index).Name
    End Function

    ''' <summary>Centres on row index of the main list; with flgOnlyIfOut only when it is off screen.</summary>
    Public Sub CenterMapByIndex(index As Integer, zoom As Integer, flgOnlyIfOut As Boolean, mode As Integer)
        Dim g = RowData(MainForm.lvwGpx, index)
        If g Is Nothing Then Return
        If zoom >= 0 Then GMC.Zoom = zoom
        Dim p As New PointLatLng(g.Latitude, g.Longitude)
        If flgOnlyIfOut AndAlso Not GMC.ViewArea.IsEmpty AndAlso GMC.ViewArea.Contains(p) Then Return
        GMC.Position = p
    End Sub

    ''' <summary>Tool panel "centre": the selected row of the list shown in this mode.</summary>
    Public Sub CenterMapListView()
        Dim lvw As ListView = If(MAP_MODE = MAP_MODE_EDIT, lvwMap, MainForm.lvwGpx)
        If lvw.SelectedIndices.Count = 0 Then Return
        Dim g = RowData(lvw, lvw.SelectedIndices(0))
        If g IsNot Nothing Then GMC.Position = New PointLatLng(g.Latitude, g.Longitude)
    End Sub

    ''' <summary>Centres on the track (the edit list in mode 1 once it has rows); flgZoom also zooms to fit it.</summary>
    Public Sub AdjustMapView(gmc As GMapControl, flgZoom As Boolean)
        Dim lvw As ListView = If(MAP_MODE = MAP_MODE_EDIT AndAlso lvwMap.Items.Count > 0, lvwMap, trackLvw)
        If lvw Is Nothing Then Return
        Dim pts = Enumerable.Range(0, lvw.Items.Count).Select(Function(i) RowData(lvw, i)).Where(Function(g) g IsNot Nothing).ToList()
        If pts.Count = 0 Then Return
        Dim nw As New PointLatLng(pts.Max(Function(g) g.Latitude), pts.Min(Function(g) g.Longitude))
        Dim se As New PointLatLng(pts.Min(Function(g) g.Latitude), pts.Max(Function(g) g.Longitude))
        gmc.Position = New PointLatLng((nw.Lat + se.Lat) / 2, (nw.Lng + se.Lng) / 2)
        If Not flgZoom Then Return
        For z = AUTO_MAX_ZOOM To gmc.MinZoom Step -1
            gmc.Zoom = z
            Dim a = gmc.FromLatLngToLocal(nw), b = gmc.FromLatLngToLocal(se)
            If a.X >= 0 AndAlso a.Y >= 0 AndAlso b.X <= gmc.ClientSize.Width AndAlso b.Y <= gmc.ClientSize.Height Then Exit For
        Next
    End Sub

    Public Sub RefreshMap()
        GMC.ReloadMap()
        GMC.Refresh()
    End Sub

    Public Sub RenumberListViewNo(lvw As ListView, tgt As String, flg As Boolean)
        GpxListViewRegister.RenumberNoColumn(lvw)
    End Sub

    Public Sub UpdateHUD(item As ListViewItem)
        hud?.MapHUD_Update(item)
        UpdateGhostHud()
    End Sub

    ''' <summary>Heading-up applies in view mode without a ghost; otherwise the map is north up.</summary>
    Public Sub UpdateHeadingUpControl()
        chkMapViewHeadingUp.Enabled = (MAP_MODE = MAP_MODE_VIEW) AndAlso Not GhostMapModule.HasGhost()
        If Not (chkMapViewHeadingUp.Enabled AndAlso chkMapViewHeadingUp.Checked) Then GMC.Bearing = 0
    End Sub

    Private Sub chkMapViewHeadingUp_CheckedChanged(sender As Object, e As EventArgs) Handles chkMapViewHeadingUp.CheckedChanged
        UpdateHeadingUpControl()
        If MainForm.lvwGpx.SelectedIndices.Count > 0 Then MainForm.UpdateMapViewHeading(MainForm.lvwGpx.SelectedIndices(0))
    End Sub

    Private Sub nudViewTrackWidth_ValueChanged(sender As Object, e As EventArgs) Handles nudViewTrackWidth.ValueChanged
        DrawTrack()
    End Sub

    ''' <summary>A marker click selects its row: edit markers in lvwMap, the others in the main list.</summary>
    Private Sub GMC_OnMarkerClick(item As GMapMarker, e As MouseEventArgs) Handles GMC.OnMarkerClick
        Dim uid = TryCast(item.Tag, String)
        If String.IsNullOrEmpty(uid) Then Return
        If item.Overlay Is editOverlay Then
            Dim k = lvwMap.Items.IndexOfKey(uid)
            If k < 0 Then Return
            lvwMap.SelectedItems.Clear()
            lvwMap.Items(k).Selected = True
            lvwMap.Items(k).EnsureVisible()
        Else
            Dim k = MainForm.lvwGpx.Items.IndexOfKey(uid)
            If k >= 0 Then MainForm.SyncAllByIndex(k, frmMain.SyncSource.LVW_KEY)
        End If
    End Sub

    ''' <summary>
    ''' In edit mode the ADD_MAP_* click adds a point after the selected edit row; in edit-one mode
    ''' it moves the point in the grid.
    ''' </summary>
    Private Async Sub GMC_MouseClick(sender As Object, e As MouseEventArgs) Handles GMC.MouseClick, GMC.MouseDoubleClick
        Dim btn = {MouseButtons.None, MouseButtons.Left, MouseButtons.Right, MouseButtons.Middle}(ADD_MAP_BUTTON)
        If e.Button <> btn OrElse e.Clicks <> ADD_MAP_CLICK Then Return
        Dim pt = GMC.FromLocalToLatLng(e.X, e.Y)
        Select Case MAP_MODE
            Case MAP_MODE_EDIT
                Await AddPinOnMap(lvwMap, pt, True, Nothing, False)
            Case MAP_MODE_EDITONE
                SetEditOneValue("Latitude", pt.Lat.ToString("F10", Globalization.CultureInfo.InvariantCulture), False)
                SetEditOneValue("Longitude", pt.Lng.ToString("F10", Globalization.CultureInfo.InvariantCulture), False)
                MapEditOneMarker.ApplyFromGrid(dgvMapEdit)
        End Select
    End Sub

#End Region

#Region "Colour coding"

    ''' <summary>
    ''' Splits the track by the MapColorMode index (time/distance interval, hour, day, colour
    ''' rule) into renderedSegments and redraws it, one palette colour per segment.
    ''' </summary>
    Public Sub ColorCodinChenge(index As Integer)
        Dim mode = CType(Math.Max(0, index), MapColorMode)
        renderedSegments = New List(Of TimeSegment)
        segColors.Clear()
        Dim lvw = trackLvw
        Dim bins As Integer() = Nothing
        If mode = MapColorMode.userScript AndAlso colorRule IsNot Nothing Then bins = ColorRuleEvaluator.BuildColorIndexPerPoint(colorRule, lvw)
        Dim first = RowData(lvw, 0)
        If first IsNot Nothing AndAlso mode <> MapColorMode.None AndAlso (mode <> MapColorMode.userScript OrElse (bins IsNot Nothing AndAlso bins.Length > 0)) Then
            Dim prevKey As Long
            For i = 0 To lvw.Items.Count - 1
                Dim g = RowData(lvw, i)
                If g Is Nothing Then Continue For
                Dim t = TimeZoneInfo.ConvertTimeFromUtc(DateTime.SpecifyKind(g.TimeUtc, DateTimeKind.Utc), Globals.myTimeZone)
                Dim key As Long
                Select Case mode
                    Case MapColorMode.TimeInterval : key = CLng(Math.Floor((g.TimeUtc - first.TimeUtc).TotalMinutes / DEFAULT_COLOR_INTERVAL))
                    Case MapColorMode.DistanceInterval : key = CLng(Math.Floor(g.Distance / DEFAULT_COLOR_GAP))
                    Case MapColorMode.HourChange : key = t.Ticks \ TimeSpan.TicksPerHour
                    Case MapColorMode.DayChange : key = t.Ticks \ TimeSpan.TicksPerDay
                    Case Else : key = bins(i)
                End Select
                If renderedSegments.Count = 0 OrElse key <> prevKey Then
                    renderedSegments.Add(New TimeSegment With {.StartIdx = i, .EndIdx = i, .Text = t.ToString("yyyy-MM-dd HH:mm:ss")})
                    segColors.Add(If(bins Is Nothing, renderedSegments.Count - 1, CInt(key)))
                    prevKey = key
                Else
                    renderedSegments(renderedSegments.Count - 1).EndIdx = i
                End If
            Next
            For Each sg In renderedSegments
                Dim e = RowData(lvw, sg.EndIdx)
                sg.Text &= " - " & TimeZoneInfo.ConvertTimeFromUtc(DateTime.SpecifyKind(e.TimeUtc, DateTimeKind.Utc), Globals.myTimeZone).ToString("HH:mm:ss")
            Next
        End If
        renderedColorCodingActive = renderedSegments.Count > 0
        DrawTrack()
        GMC.Refresh()
    End Sub

    Private Sub cmbColorCoding_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbColorCoding.SelectedIndexChanged
        ' The colour rule file is asked for the first time the user picks userScript.
        If cmbColorCoding.SelectedIndex = MapColorMode.userScript AndAlso colorRule Is Nothing AndAlso Me.Visible Then
            colorRule = ColorRuleJsonIO.OpenAndLoadColorRuleJson("", MainForm.ScriptDir)
        End If
        ColorCodinChenge(cmbColorCoding.SelectedIndex)
    End Sub

    ''' <summary>Multi-overlay segment checking is off (DEFAULT_MULTI_OVERLAY), so there is no list.</summary>
    Public Function GetCheckedMultiOverlayStatsSegments() As List(Of TimeSegment)
        Return Nothing
    End Function

    ''' <summary>Highlights segment segmentNo (1-based) of renderedSegments; 0 clears it.</summary>
    Public Sub SelectColorSegmentFromStats(segmentNo As Integer)
        For Each r In trackOverlay.Routes.Where(Function(x) x.Name = "segsel").ToList()
            trackOverlay.Routes.Remove(r)
        Next
        If segmentNo >= 1 AndAlso segmentNo <= renderedSegments.Count AndAlso trackLvw IsNot Nothing Then
            Dim sg = renderedSegments(segmentNo - 1)
            Dim pts = Enumerable.Range(sg.StartIdx, sg.EndIdx - sg.StartIdx + 1).Select(Function(i) RowData(trackLvw, i)).Where(Function(g) g IsNot Nothing).Select(Function(g) New PointLatLng(g.Latitude, g.Longitude))
            trackOverlay.Routes.Add(New GMapRoute(pts, "segsel") With {.Stroke = New Pen(Color.FromArgb(160, Color.Yellow), CSng(nudViewTrackWidth.Value) * 2)})
        End If
        GMC.Refresh()
    End Sub

#End Region

#Region "Chart"

    Public Sub ShowChartCursorsByIndex(index As Integer, showGhost As Boolean)
        If index < 0 OrElse index >= chartPoints.Count Then
            ClearAllChartCursors()
            Return
        End If
        Const kind As Integer = ChartDrawModule.CHART_SLOT1_DEFAULT_KIND
        Dim v = ChartDrawModule.GetGpxChartValueAt(chartPoints, index, kind, 0)
        Dim gd, gv As Double
        Dim hasGhost = showGhost AndAlso GhostManagerModule.TryGetFirstGhostChartValue(RowData(MainForm.lvwGpx, index), index, GhostAfterGoalStep, kind, gd, gv)
        ChartDrawModule.ShowChartCursor(chtMap, chartPoints(index).Distance / 1000.0, v, ChartDrawModule.FormatGpxChartValue(kind, v), Color.Red, Nothing,
                                        If(hasGhost, gd, CType(Nothing, Double?)), If(hasGhost, gv, CType(Nothing, Double?)), ChartDrawModule.FormatGpxChartValue(kind, gv))
    End Sub

    Public Sub ClearAllChartCursors()
        ChartDrawModule.ClearChartCursor(chtMap)
    End Sub

    Private Sub chkGhostOnChart_CheckedChanged(sender As Object, e As EventArgs) Handles chkGhostOnChart.CheckedChanged
        If MainForm.lvwGpx.SelectedIndices.Count > 0 Then ShowChartCursorsByIndex(MainForm.lvwGpx.SelectedIndices(0), chkGhostOnChart.Checked)
    End Sub

#End Region

#Region "Map edit"

    ''' <summary>
    ''' Inserts a point at pt after the selected row of lvw (appends without a selection) and
    ''' returns its row index; with flgMarker the edit list also gets its marker.
    ''' </summary>
    Public Function AddPinOnMap(lvw As ListView, pt As PointLatLng, flgMarker As Boolean, elev As Double?, flgSilent As Boolean) As Task(Of Integer)
        Dim at As Integer = If(lvw.SelectedIndices.Count > 0, lvw.SelectedIndices(lvw.SelectedIndices.Count - 1) + 1, -1)
        Return Task.FromResult(AddPointToLVW(lvw, pt, If(elev, 0.0), flgMarker, flgSilent, Nothing, at))
    End Function

    ''' <summary>Inserts one point at insertIndex (appends when out of range); returns its row index.</summary>
    Public Function AddPointToLVW(lvw As ListView, pt As PointLatLng, elev As Double, flgMarker As Boolean, flgSilent As Boolean, obj As Object, insertIndex As Integer) As Integer
        If lvw Is Nothing Then Return -1
        ' Values a placed pin does not have are absent (NaN), as in GpxPoint.
        Dim gdt As New frmMain.T_GPX_LISTITEM With {.Latitude = pt.Lat, .Longitude = pt.Lng, .Elevation = elev,
            .HeadingDeg = Double.NaN, .Cadence = Double.NaN, .Power = Double.NaN, .AirTemp = Double.NaN}
        Dim idx As Integer = GpxListViewRegister.AddGpxListViewAt(lvw, gdt, insertIndex, flgSilent)
        GpxListViewRegister.RenumberNoColumn(lvw)
        If flgMarker AndAlso lvw Is lvwMap Then MapEditMarkersDirect.AddMarkerForRow(lvwMap, editOverlay, idx)
        Return idx
    End Function

    ''' <summary>Empties the grid values and removes the edit markers (the multi-point ones only when overlay is given).</summary>
    Public Sub ClearMapEdit(dgv As DataGridView, overlay As GMapOverlay, oneOverlay As GMapOverlay)
        If overlay IsNot Nothing Then MapEditMarkersDirect.ClearAll(overlay)
        If oneOverlay IsNot Nothing Then MapEditOneMarker.RemoveMarker()
        Globals.m_IsMapEditUpdating = True
        For Each r As DataGridViewRow In dgv.Rows
            r.Cells(0).Value = Nothing
        Next
        Globals.m_IsMapEditUpdating = False
    End Sub

    ''' <summary>Grid of the selected row (No, Latitude, Longitude) whose edits move the edit-one marker.</summary>
    Private Sub FillEditOne(lvw As ListView)
        If dgvMapEdit.Rows.Count = 0 Then
            For Each key In {"No", "Latitude", "Longitude"}
                dgvMapEdit.Rows(dgvMapEdit.Rows.Add()).HeaderCell.Value = key
            Next
        End If
        FillEditOneRow(lvw, If(lvw.SelectedIndices.Count > 0, lvw.SelectedIndices(0), -1))
        MapEditOneMarker.ApplyFromGrid(dgvMapEdit)
    End Sub

    ''' <summary>Puts row idx's No, latitude and longitude into the one-point grid (empty for no row).</summary>
    Private Sub FillEditOneRow(lvw As ListView, idx As Integer)
        Dim g = RowData(lvw, idx)
        Dim ci = Globalization.CultureInfo.InvariantCulture
        SetEditOneValue("No", If(g Is Nothing, "", lvw.Items(idx).SubItems(LVW_NO).Text), True)
        SetEditOneValue("Latitude", If(g Is Nothing, "", g.Latitude.ToString("F10", ci)), True)
        SetEditOneValue("Longitude", If(g Is Nothing, "", g.Longitude.ToString("F10", ci)), True)
    End Sub

    Private Sub SetEditOneValue(key As String, value As String, quiet As Boolean)
        Globals.m_IsMapEditUpdating = quiet
        For Each r As DataGridViewRow In dgvMapEdit.Rows
            If CStr(r.HeaderCell.Value) = key Then r.Cells(0).Value = value
        Next
        Globals.m_IsMapEditUpdating = False
    End Sub

    ''' <summary>
    ''' Edit one: OK writes the grid's point into the main-list row its No names, recalculated and
    ''' committed as the list's delete does; Reset puts that row's point back into the grid.
    ''' </summary>
    Private Sub btnMapEditOKReset_Click(sender As Object, e As EventArgs) Handles btnMapEditOK.Click, btnMapEditReset.Click
        Dim lvw = MainForm.lvwGpx
        Dim no As Integer, lat, lng As Double
        Dim g = If(MapEditOneMarker.TryGetRowNo(dgvMapEdit, no), RowData(lvw, no - 1), Nothing)
        If g Is Nothing Then Return
        If sender Is btnMapEditReset Then
            FillEditOneRow(lvw, no - 1)
        ElseIf MapEditOneMarker.TryGetLatLng(dgvMapEdit, lat, lng) Then
            g.Latitude = lat
            g.Longitude = lng
            GpxListViewRegister.FillItem(lvw.Items(no - 1), g)
            Dim re = MainForm.mnuEditReCalc.Checked
            GpxListViewCalc.RecalcGpxListView(lvw, 0, -1, True, re, re, True, re, re, MainForm.prmSlope, MainForm, "MAIN", False)
            GpxFileIO.CommitMasterRowsFromLvwGpx(lvw, MainForm, False)
        End If
        MapEditOneMarker.ApplyFromGrid(dgvMapEdit)
    End Sub

    Private Sub lvwMap_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lvwMap.SelectedIndexChanged
        MapEditPinManager.ShowEditBoundaryPins(Me)
    End Sub

#End Region

#Region "Ghost"

    ''' <summary>Resets the ghost state for a newly loaded track and its start/goal rows.</summary>
    Public Sub SetGhostInz(lvw As ListView)
        GhostAfterGoalStep = 0
        GhostMapModule.RefreshGhostRangeFromCurrentState(Me)
        UpdateHeadingUpControl()
    End Sub

    Public Sub ClearGhost(lvw As ListView)
        GhostMapModule.ClearGhost(ghostOverlay)
        GhostAfterGoalStep = 0
        If ghostHud IsNot Nothing Then ghostHud.Visible = False
        UpdateHeadingUpControl()
        GMC.Refresh()
    End Sub

    Public Sub UpdateGhostEx()
        Dim idx As Integer = If(MainForm.lvwGpx.SelectedIndices.Count > 0, MainForm.lvwGpx.SelectedIndices(0), 0)
        GhostMapModule.UpdateGhost(Me, idx, ghostOverlay, tbrGhostPin.Value, chkGhostTrack.Checked, chkGhostMarker.Checked)
        UpdateGhostHud()
        GMC.Refresh()
    End Sub

    ''' <summary>
    ''' Generate: clears the old ghost and makes one from the GPX in txtGhostFile; a ghost JSON there
    ''' is first loaded into the form, then each of its enabled ghosts is made with its own settings.
    ''' </summary>
    Private Sub btnGhostGenerate_Click(sender As Object, e As EventArgs) Handles btnGhostGenerate.Click
        ClearGhost(MainForm.lvwGpx)
        Dim msg As String = ""
        If IO.Path.GetExtension(txtGhostFile.Text).Equals(".json", StringComparison.OrdinalIgnoreCase) Then
            If GhostJsonModule.LoadGhostJsonFileToForm(Me, txtGhostFile.Text, msg) Then
                Dim mode = If(chkGhostRaw.Checked, GhostManagerModule.E_GHOST_START_MODE.RawStart, GhostManagerModule.E_GHOST_START_MODE.Nearest)
                For i = 0 To GhostJsonData.Ghosts.Count - 1
                    Dim gh = GhostJsonData.Ghosts(i)
                    If Not gh.Enabled Then Continue For
                    msg = GhostMapModule.BuildGenerateGhostUiMessage(GhostMapModule.GenerateGhostBySetting(Me, MainForm.lvwGpx, gh.GpxFileName, gh.CursorFolder,
                              chkGhostCross.Checked, mode, gh.CursorOpacity, gh.ShowTrack, gh.ShowCursor, ghostOverlay, i))
                    If msg <> "" Then Exit For
                Next
            End If
        Else
            msg = GhostMapModule.BuildGenerateGhostUiMessage(GhostMapModule.GenerateGhost(Me, MainForm.lvwGpx, txtGhostFile.Text, txtGhostPin.Text, chkGhostCross.Checked))
        End If
        If msg <> "" Then
            CM.ErrMsg(msg)
            Return
        End If
        UpdateHeadingUpControl()
        UpdateGhostEx()
    End Sub

    Private Sub Ghost_Changed(sender As Object, e As EventArgs) Handles tbrGhostPin.ValueChanged, chkGhostTrack.CheckedChanged, chkGhostMarker.CheckedChanged
        UpdateGhostEx()
    End Sub

    Public Function ApplyGhostStartLine(line As GhostManagerModule.T_GHOST_LINE) As Boolean
        GhostStartLine = line
        Return RedrawGhostLines()
    End Function

    Public Function ApplyGhostGoalLine(line As GhostManagerModule.T_GHOST_LINE) As Boolean
        GhostGoalLine = line
        Return RedrawGhostLines()
    End Function

    Public Sub ClearGhostStartLine()
        GhostStartLine = Nothing
        RedrawGhostLines()
    End Sub

    Public Sub ClearGhostGoalLine()
        GhostGoalLine = Nothing
        RedrawGhostLines()
    End Sub

    ''' <summary>Draws the start/goal lines (pins from txtPinStart/txtPinEnd) and updates the range rows.</summary>
    Private Function RedrawGhostLines() As Boolean
        GhostMapModule.RefreshGhostLineDisplay(ghostOverlay, GhostStartLine, GhostGoalLine, txtPinStart.Text, txtPinEnd.Text)
        GhostMapModule.UpdateGhostLinePanelBackColor(Me)
        GhostMapModule.RefreshGhostRangeFromCurrentState(Me)
        GMC.Refresh()
        Return True
    End Function

    Public Sub SetGhostHudMask(mask As UInteger)
        Globals.GhostHudMask = mask
        UpdateGhostHud()
    End Sub

    ''' <summary>Ghost HUD text from the last UpdateGhost, at the corner chosen in cmbGhostHUDPos.</summary>
    Private Sub UpdateGhostHud()
        If ghostHud Is Nothing Then Return
        If Not GhostMapModule.HasGhost() Then
            ghostHud.Visible = False
            Return
        End If
        Dim lines = GhostMapModule.BuildGhostHudLinesMulti(Globals.GhostHudDataList, Globals.GhostHudMask, False)
        ghostHud.SetRowCount(lines.Length)
        ghostHud.TextHUD_Update(lines)
        PlaceGhostHud()
        ghostHud.Visible = True
    End Sub

    Private Sub PlaceGhostHud()
        If ghostHud Is Nothing Then Return
        Dim p = cmbGhostHUDPos.SelectedIndex
        Dim right = (p = TextHUD.PANEL_POS1_RIGHT_TOP OrElse p = TextHUD.PANEL_POS1_RIGHT_BOTTOM)
        Dim bottom = (p = TextHUD.PANEL_POS1_LEFT_BOTTOM OrElse p = TextHUD.PANEL_POS1_RIGHT_BOTTOM)
        ghostHud.Left = If(right, GMC.Width - ghostHud.Width - 12, 12)
        ghostHud.Top = If(bottom, GMC.Height - ghostHud.Height - 12, 12)
        ghostHud.Anchor = If(right, AnchorStyles.Right, AnchorStyles.Left) Or If(bottom, AnchorStyles.Bottom, AnchorStyles.Top)
        ghostHud.BringToFront()
    End Sub

    Private Sub cmbGhostHUDPos_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbGhostHUDPos.SelectedIndexChanged
        PlaceGhostHud()
    End Sub

#End Region

#Region "Photo"

    ''' <summary>Links the photos in folder to the rows of lvw and remembers the folder (isPhotoLink).</summary>
    Public Sub LinkGpxPhoto(folder As String, lvw As ListView, cb As Action(Of Integer, String))
        Dim exif As String = If(Globals.exiftoolUse, Globals.exiftoolPath, "")
        Dim photos = PhotoGpxModule.LoadPhotoMetaList(folder, Globals.myTimeZone, "MAP", cb, exif)
        PhotoGpxModule.BuildPhotoLink(lvw, Globals.myTimeZone, Globals.PreViewParam)
        PhotoGpxModule.UpdatePhotoIcon(lvw, Globals.PreViewParam.LINK_MARKS)
        Globals.oldPhotoLinkFolder = folder
        If Globals.photoPreload Then
            PhotoPreviewPrefetchModule.PrefetchPhotoPreviewsAfterLink(photos, Globals.PreViewParam.MaxWidth, PHOTO_PREFETCH_ALL,
                                                                     Globals.PreViewParam.BorderSize, Globals.PreViewParam.BorderColor, exif)
        End If
    End Sub

    Private Sub mnuMapToolLinkPhotoGo_Click(sender As Object, e As EventArgs) Handles mnuMapToolLinkPhotoGo.Click
        If Not AllowMapMenu(mnuMapToolLinkPhotoGo) Then Exit Sub
        Dim folder As String = FolderSelectModule.SelectFolder("Select the photo folder")
        If folder = "" Then Exit Sub
        LinkGpxPhoto(folder, MainForm.lvwGpx, Nothing)
    End Sub

#End Region

End Class
