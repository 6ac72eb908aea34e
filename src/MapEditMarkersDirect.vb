' Keeps map ring markers and one polyline route in step with the rows of a ListView that hold
' latitude and longitude text. Each row's ListViewItem is mapped to its marker in _map, while
' _routePts and _route hold the route drawn through the rows' coordinates in row order. Row-level
' calls add, move or remove a marker, then either append one route point or rebuild the whole
' route. RebuildAllFromListView resets every marker and the route in one pass. Style setters store
' module-level values that new markers and route pens read, and this state is shared by every
' caller.
Option Strict On
Option Explicit On

Imports System.Drawing.Drawing2D
Imports GMap.NET
Imports GMap.NET.WindowsForms
Imports GMap.NET.WindowsForms.Markers

Public Module MapEditMarkersDirect

    ' === Styling setter（既存のちょい足し） ===
    Public Sub SetMarkerStyle(
    ringColor As Color,
    Optional radius As Integer = 10,
    Optional ringWidth As Single = 3.0F,
    Optional drawBorder As Boolean = False,
    Optional borderColor As Color = Nothing,
    Optional addCenterCross As Boolean = True,
    Optional crossColor As Color = Nothing)

        ' Stores the style that later AddRingMarker calls use, so markers already on the map keep
        ' their old look. An omitted Color argument arrives as an empty Color, so IsEmpty turns an
        ' omitted border or cross color into black.
        _ringColor = ringColor
        _radius = radius
        _ringWidth = ringWidth
        _drawBorder = drawBorder
        _borderColor = If(borderColor.IsEmpty, Color.Black, borderColor)
        _addCenterCross = addCenterCross
        _crossColor = If(crossColor.IsEmpty, Color.Black, crossColor)
    End Sub

    ' ルートの見た目を設定（色、太さ、透明度、線種、角、端）
    Public Sub SetRouteStyle(
    routeColor As Color,
    Optional width As Single = 3.0F,
    Optional alpha As Integer = 255,
    Optional dash As DashStyle = DashStyle.Solid,
    Optional lineJoin As LineJoin = LineJoin.Round,
    Optional startCap As LineCap = LineCap.Round,
    Optional endCap As LineCap = LineCap.Round,
    Optional dashPattern As Single() = Nothing)

        ' These values are kept for every route pen created later; ApplyRouteStyle reads them.
        _routeColor = routeColor
        _routeWidth = width
        ' Clamps alpha to the 0-255 range that Color.FromArgb accepts, so 300 becomes 255 and -5
        ' becomes 0.
        _routeAlpha = Math.Max(0, Math.Min(255, alpha))
        _routeDash = dash
        _routeLineJoin = lineJoin
        _routeStartCap = startCap
        _routeEndCap = endCap
        _routeDashPattern = dashPattern

        ' 既存の _route にも即時反映
        If _route IsNot Nothing AndAlso _route.Stroke IsNot Nothing Then
            ' Restyles the existing pen in place, so the visible route changes without being
            ' rebuilt.
            ApplyRouteStyle(_route.Stroke)
        End If
    End Sub

    ' マーカー（リングマーカー）スタイル
    Public _ringColor As Color = Color.DodgerBlue
    ''' <summary>
    ''' These public fields are also read by MapEditOneMarker when it creates its marker, so
    ''' SetMarkerStyle affects that marker too, except for its ring color.
    ''' </summary>
    Public _radius As Integer = 10
    Public _ringWidth As Single = 3.0F
    Public _drawBorder As Boolean = False
    Public _borderColor As Color = Color.Black
    Public _addCenterCross As Boolean = True
    Public _crossColor As Color = Color.Black

    ' === 内部状態（この方式専用） ===
    Private _route As GMapRoute
    ''' <summary>
    ''' Keyed by ListViewItem reference rather than row index, so a marker stays tied to its item
    ''' when rows are removed or re-added and indices shift.
    ''' </summary>
    Private ReadOnly _map As New Dictionary(Of ListViewItem, GMapMarker)()
    ''' <summary>
    ''' Points of the current route in row order; RebuildRouteFromListView refills it and
    ''' AppendRoutePoint grows it.
    ''' </summary>
    Private ReadOnly _routePts As New List(Of PointLatLng)


    Private _routeColor As Color = Color.DodgerBlue
    Private _routeAlpha As Integer = 255                    ' 透明度 0-255
    Private _routeWidth As Single = 3.0F
    Private _routeDash As DashStyle = DashStyle.Solid       ' 直線/破線
    Private _routeLineJoin As LineJoin = LineJoin.Round     ' コーナー形状
    Private _routeStartCap As LineCap = LineCap.Round       ' 始点端
    Private _routeEndCap As LineCap = LineCap.Round         ' 終点端
    Private _routeDashPattern As Single() = Nothing         ' 破線パターン（任意）


    ' ==== rebuild モード定義 ====
    Public Const REBUILD_ALL As Integer = 0     ' 全削除→全追加
    ''' <summary>
    ''' With REBUILD_APPEND, RebuildRouteFromListView keeps _routePts and only reads rows from index
    ''' _routePts.Count onward.
    ''' </summary>
    Public Const REBUILD_APPEND As Integer = 1     ' 既存は残し、末尾に追記


    ' === マーカー追加/更新/削除（軽量・行単位更新を想定） ===
    Public Sub AddMarkerForRow(lv As ListView, overlay As GMapOverlay, rowIndex As Integer, Optional doRouteUpdate As Boolean = True)

        ' Missing or out-of-range inputs return silently. A marker is created only the first time
        ' an item is seen; a row already in _map keeps its marker and position, which
        ' UpdateMarkerForRow moves.
        If lv Is Nothing OrElse overlay Is Nothing Then Return
        If rowIndex < 0 OrElse rowIndex >= lv.Items.Count Then Return

        Dim it As ListViewItem = lv.Items(rowIndex)
        Dim lat As Double, lng As Double

        ' --- マーカー ---
        If Not _map.ContainsKey(it) Then
            ' Rows whose coordinates fail to parse or lie out of range get no marker and no route
            ' update.
            If Not TryGetLatLng_FromLvwMap(it, lat, lng) Then Return
            Dim mk = GMapRingMarkers.AddRingMarker(overlay, lat, lng, _ringColor, _radius, _ringWidth, _drawBorder, _borderColor, _addCenterCross, _crossColor)
            If mk Is Nothing Then Return
            ' The tag holds the item's Name, and the tooltip is built from the row index at
            ' creation time.
            mk.Tag = it.Name
            mk.ToolTipText = PinBitmapFactory.MakeMarkerTips(rowIndex, lat, lng)
            mk.ToolTipMode = MarkerTooltipMode.OnMouseOver
            _map(it) = mk
        End If

        '  --- 現在の座標PointLatLngを作成 ---
        If (doRouteUpdate) Then
            ' Only the last row is appended incrementally; a row anywhere else changes point
            ' order, so the whole route is rebuilt.
            ' --- 末尾追加の場合は_routePtsに追加可能なら追加 ---
            If rowIndex = lv.Items.Count - 1 Then
                ' ★保険：未生成なら生成しておく
                If _route Is Nothing OrElse overlay.Routes.IndexOf(_route) = -1 Then
                    ' With no route yet, or one no longer on this overlay, the whole route is
                    ' built from all rows instead of appending.
                    RebuildRouteFromListView(lv, overlay, REBUILD_ALL)
                    Return
                End If
                ' Read again here because lat and lng are only filled when the marker was created
                ' in this call; otherwise they are still 0.
                If Not TryGetLatLng_FromLvwMap(it, lat, lng) Then Return
                AppendRoutePoint(overlay, New PointLatLng(lat, lng))
                Return
            End If

            ' --- 変更の場合は全削除→_routePts作成し全追加 ---
            RebuildRouteFromListView(lv, overlay, REBUILD_ALL)
        End If

    End Sub

    Public Sub UpdateMarkerForRow(lv As ListView, rowIndex As Integer)

        ' Only rows that already have a marker and readable coordinates are moved. No overlay is
        ' passed in, so the route is rebuilt on the marker's own overlay.
        If lv Is Nothing Then Return
        If rowIndex < 0 OrElse rowIndex >= lv.Items.Count Then Return

        Dim it As ListViewItem = lv.Items(rowIndex)
        Dim mk As GMapMarker = Nothing
        Dim lat As Double, lng As Double

        If _map.TryGetValue(it, mk) AndAlso TryGetLatLng_FromLvwMap(it, lat, lng) Then
            mk.Position = New PointLatLng(lat, lng)

            ' --- マーカー位置が変われば、_routePtsを作成し既存ルートと入替 ---
            Dim ov = mk.Overlay
            If ov IsNot Nothing Then
                RebuildRouteFromListView(lv, ov, REBUILD_ALL)
            End If
        End If
    End Sub

    Public Sub RemoveMarkerForRow(lv As ListView, overlay As GMapOverlay, rowIndex As Integer)

        ' The row itself stays in the list view; only its marker and mapping are dropped, and the
        ' route is rebuilt from the rows present now.
        If lv Is Nothing OrElse overlay Is Nothing Then Return
        If rowIndex < 0 OrElse rowIndex >= lv.Items.Count Then Return

        Dim it As ListViewItem = lv.Items(rowIndex)
        Dim mk As GMapMarker = Nothing

        ' --- 対象行に対するマーカーが存在すればマーカーを削除 ---
        If _map.TryGetValue(it, mk) Then
            overlay.Markers.Remove(mk)
            _map.Remove(it)
        End If

        ' --- 1つ削除されたので、すべてのRouteを作成 ---
        RebuildRouteFromListView(lv, overlay, REBUILD_ALL)
    End Sub


    ' --- LvwMap から取得した緯度・経度をセットしたマーカー ---
    Public Sub RebuildAllFromListView(lv As ListView, oly As GMapOverlay)

        ' Clears all markers and routes from the overlay, not only those in _map, and then adds a
        ' marker for each row again.
        If lv Is Nothing OrElse oly Is Nothing Then Exit Sub
        Dim i As Integer

        oly.Markers.Clear()
        oly.Routes.Clear()
        _map.Clear()
        _route = Nothing
        _routePts.Clear()

        '　--- プログレスバー開始 ---
        Const STR_PROGRESS_HEADER = "Rebuilding Map"
        ProgressHub.PROGRESS_BEGIN(STR_PROGRESS_HEADER, False, "MAP", False)

        '--- マーカー追加を全件繰り返し追加する ---
        For i = 0 To lv.Items.Count - 1
            ' Route updates are switched off for each row, so the route is built once after the
            ' loop rather than once per row.
            AddMarkerForRow(lv, oly, i, False)

            ProgressHub.PROGRESS_UPDATEEX(i, lv.Items.Count, STR_PROGRESS_HEADER, 5, False, "MAP", False, 100)

        Next

        '　--- プログレスバー終了 ---
        ProgressHub.PROGRESS_END(STR_PROGRESS_HEADER, False, "MAP", False)

        ' Add rebuild all clear 2025/11/02 --->
        RebuildRouteFromListView(lv, oly, REBUILD_ALL)

        ' ▼再描画トリガー（中心座標を再設定）
        If GpxViewExtension.MapHost IsNot Nothing Then
            If GpxViewExtension.MapHost.GMC IsNot Nothing Then
                ' Assigning the map's current position back to itself is what makes the control
                ' redraw here.
                Dim center = GpxViewExtension.MapHost.GMC.Position
                GpxViewExtension.MapHost.GMC.Position = center
            End If
        End If
        ' <--- Add rebuild all clear 2025/11/02

    End Sub

    ' すべてのマーカー（CPピン以外）を削除
    ' --- 履歴クリア時などに呼んで全マーカーを消す想定 ---
    Public Sub ClearAll(overlay As GMapOverlay)

        ' Removes only the markers this module tracks, so other markers on the overlay stay, but
        ' every route on the overlay is cleared.
        If overlay IsNot Nothing Then

            For Each mk In _map.Values
                overlay.Markers.Remove(mk)
            Next

            _map.Clear()
            overlay.Routes.Clear()
            _route = Nothing
            _routePts.Clear()
        End If
    End Sub


    ''' <summary>
    ''' Without a route, points gather in _routePts, and the route is created once two exist, since
    ''' one point draws no line. With a route, the point goes straight into its Points and a redraw
    ''' is forced.
    ''' </summary>
    Private Sub AppendRoutePoint(overlay As GMapOverlay, p As PointLatLng)

        If overlay Is Nothing Then Exit Sub

        If _route Is Nothing Then
            ' ルート未生成の場合：点を貯めて2点以上で生成
            _routePts.Add(p)

            If _routePts.Count >= 2 Then
                _route = New GMapRoute(_routePts, "editRoute") With {.IsVisible = True}
                ' The pen starts with the current color, alpha and width; ApplyRouteStyle then
                ' sets dash, joins and caps.
                _route.Stroke = New Pen(Color.FromArgb(_routeAlpha, _routeColor), _routeWidth)
                ApplyRouteStyle(_route.Stroke)
                overlay.Routes.Add(_route)
            End If
        Else
            ' -------------------------------------------------------------------
            ' 既存ルートが存在する場合：既存ルートに追加版
            ' -------------------------------------------------------------------
            ' 既存ルートに追加+再描画
            _route.Points.Add(p)
            ForceRouteRedraw(overlay, _route)
        End If
    End Sub

    Public Sub RebuildRouteFromListView(lv As ListView, overlay As GMapOverlay, Optional mode As Integer = REBUILD_ALL)
        ' In REBUILD_ALL mode the old route is taken off the overlay and points are read again
        ' from row 0. Rows with bad coordinates are skipped, so the route joins only the valid
        ' rows.
        If lv Is Nothing OrElse overlay Is Nothing Then Exit Sub

        Dim iStart, i As Integer
        Dim str As String
        Dim tmpList As List(Of PointLatLng)
        Dim lat As Double
        Dim lng As Double

        ' -------------------------------------------------------------------
        ' 追加用に _routePts を作成する処理
        ' -------------------------------------------------------------------
        If mode = REBUILD_ALL Then ' --- 全て作成版 ---------------------------------------------
            _routePts.Clear()
            iStart = 0
            If _route IsNot Nothing Then
                If overlay.Routes.Contains(_route) Then
                    overlay.Routes.Remove(_route)
                End If
                _route = Nothing
            End If

        Else  ' --- 追記の場合：既存の点数以降を対象にする ----------------------------------------
            iStart = _routePts.Count

        End If

        ' --- プログレスバー開始 ---
        str = "Rebuilding route"
        ProgressHub.PROGRESS_BEGIN(str, False, "MAP", False)

        ' --- 対象範囲（iStart~lv.Items.Count-1）のマーカー位置の座標をadd ---
        tmpList = New List(Of PointLatLng)()
        For i = iStart To lv.Items.Count - 1
            If TryGetLatLng_FromLvwMap(lv.Items(i), lat, lng) Then
                tmpList.Add(New PointLatLng(lat, lng))
            End If

            ProgressHub.PROGRESS_UPDATEEX(i, lv.Items.Count, str, 5, False, "MAP", False, 100)

        Next

        ' --- プログレスバー終了 ---
        ProgressHub.PROGRESS_END(str, False, "MAP", False)

        ' A route needs at least two points; in REBUILD_ALL mode, zero or one valid row leaves
        ' _route as Nothing and draws nothing.
        If tmpList.Count >= 2 Then

            ' --- _routePtsに現在のリスト（tmpList）を追加 ---
            _routePts.AddRange(tmpList)


            ' --- 現在のリスト（_routePts）を元にRouteを再構築 ---
            _route = New GMapRoute(_routePts, "editRoute") With {.IsVisible = True}
            _route.Stroke = New Pen(Color.FromArgb(_routeAlpha, _routeColor), _routeWidth)
            ApplyRouteStyle(_route.Stroke)
            overlay.Routes.Add(_route)
        End If
    End Sub


    ''' <summary>
    ''' Sets every stored style value on the pen. A missing or empty dash pattern leaves the pen's
    ''' pattern unchanged; assigning a pattern switches the GDI+ pen to a custom dash style.
    ''' </summary>
    Private Sub ApplyRouteStyle(p As Pen)
        If p Is Nothing Then Exit Sub
        p.Color = Color.FromArgb(_routeAlpha, _routeColor)
        p.Width = _routeWidth
        p.DashStyle = _routeDash
        p.LineJoin = _routeLineJoin
        p.StartCap = _routeStartCap
        p.EndCap = _routeEndCap
        If _routeDashPattern IsNot Nothing AndAlso _routeDashPattern.Length > 0 Then
            p.DashPattern = _routeDashPattern
        End If
    End Sub

    ' 表示されないような事象への対処
    Private Sub ForceRouteRedraw(overlay As GMapOverlay, route As GMapRoute)

        ' Works in three steps: it reinserts the route at the same index, calls RegenerateShape
        ' through reflection when GMapRoute has such a public method, and invalidates the control.
        ' Reflection errors are swallowed, so a missing or failing method does not stop the
        ' redraw.
        If overlay Is Nothing OrElse route Is Nothing Then Return

        ' 1) ルート生成直後に、まだコントロール未表示だと内部準備が遅れる場合がある
        '    一度コレクションから外して挿入し直す（オーバーレイが再登録→再レイアウト）
        Dim i As Integer = overlay.Routes.IndexOf(route)
        If i >= 0 Then
            overlay.Routes.RemoveAt(i)
            overlay.Routes.Insert(i, route)
        End If

        ' 2) Shape の再生成を促す（存在すれば）
        Try
            Dim mi = GetType(GMapRoute).GetMethod("RegenerateShape")
            If mi IsNot Nothing Then
                Dim ctl As GMapControl = overlay.Control
                If ctl IsNot Nothing Then
                    mi.Invoke(route, New Object() {ctl})
                End If
            End If
        Catch

        End Try

        ' 3) 再描画要求
        Dim mapCtl As GMapControl = overlay.Control
        If mapCtl IsNot Nothing Then
            mapCtl.Invalidate()
        End If
    End Sub

    ' 指定ルートを削除
    Private Sub TryRemoveRoute(overlay As GMapOverlay, ByRef route As GMapRoute)
        ' The route is passed ByRef, so the caller's variable is set to Nothing whether or not the
        ' route was found on the overlay.
        If overlay Is Nothing OrElse route Is Nothing Then Return
        If overlay.Routes Is Nothing Then
            route = Nothing
            Exit Sub
        End If

        Dim i As Integer = overlay.Routes.IndexOf(route)
        If i >= 0 AndAlso i < overlay.Routes.Count Then

            overlay.Routes.RemoveAt(i)
        End If
        route = Nothing

    End Sub

    Public Sub RemoveEditRoute(overlay As GMapOverlay)
        ' Finally clears _route even if removal throws, so later calls build a fresh route.
        Try
            TryRemoveRoute(overlay, _route)
        Catch
        Finally
            _route = Nothing
        End Try
    End Sub

    ' Helper: read numeric strings (from "Map" control’s SubItems) safely (invariant)
    Private Function TryGetLatLng_FromLvwMap(it As ListViewItem, ByRef lat As Double, ByRef lng As Double) As Boolean

        ' Outputs start at 0, so a missing item or too few subitems return them as 0.
        lat = 0.0
        lng = 0.0

        If it Is Nothing Then
            Return False
        End If

        ' Both checks guard the SubItems indexing; a row with too few columns is treated as having
        ' no position.
        If it.SubItems.Count <= LVW_LATI Then ' LAT列
            Return False
        End If

        If it.SubItems.Count <= LVW_LONG Then ' LNG列
            Return False
        End If

        Dim slat As String = it.SubItems(LVW_LATI).Text
        Dim slng As String = it.SubItems(LVW_LONG).Text
        ' Invariant culture with the Float style accepts a sign, a decimal point, an exponent and
        ' surrounding spaces but no thousands separator, so "35.68" parses and "1,234" fails in
        ' any locale.
        Dim ci = System.Globalization.CultureInfo.InvariantCulture
        Dim okLat = Double.TryParse(slat, Globalization.NumberStyles.Float, ci, lat)
        Dim okLng = Double.TryParse(slng, Globalization.NumberStyles.Float, ci, lng)

        ' The range check rejects values that parse but lie out of range, such as "91" for
        ' latitude or "-181" for longitude, and it also keeps infinities out.
        Return (okLat AndAlso okLng AndAlso
                Not Double.IsNaN(lat) AndAlso Not Double.IsNaN(lng) AndAlso
                lat >= -90.0 AndAlso lat <= +90.0 AndAlso
                lng >= -180.0 AndAlso lng <= +180.0)
    End Function


    ' Public API: 選択行を一括削除（lvwMap + マーカー）
    Public Sub RemoveSelectedOnMap(
    lvw As ListView,
    overlay As GMapOverlay,
    Optional autoReNo As Boolean = False,
    Optional funcReCalc As Action(Of ListView, Boolean) = Nothing)

        ' Deletes the selected rows and their markers in one pass. The caller's funcReCalc then
        ' runs with autoReNo before the route is rebuilt from the remaining rows.
        If lvw Is Nothing OrElse overlay Is Nothing Then Exit Sub
        If lvw.SelectedIndices Is Nothing OrElse lvw.SelectedIndices.Count = 0 Then Exit Sub

        Dim total As Integer = lvw.Items.Count
        If total <= 0 Then Exit Sub

        ' 選択IDを重複排除で集める
        Dim targetIdx As New HashSet(Of Integer)()
        Dim targetItems As New List(Of ListViewItem)()
        Dim firstIndex As Integer = Integer.MaxValue

        ' The HashSet drops repeated indices, and firstIndex records the lowest one, which later
        ' picks the next selection.
        For Each idxObj In lvw.SelectedIndices
            Dim i As Integer = CInt(idxObj)
            If i < 0 OrElse i >= total Then Continue For
            If targetIdx.Add(i) Then
                targetItems.Add(lvw.Items(i))
                If i < firstIndex Then firstIndex = i
            End If
        Next

        If targetIdx.Count = 0 Then Exit Sub

        ' ---------------------------------------------------------------------------------------
        ' --- 対象のマーカーを削除 ---
        ' ---------------------------------------------------------------------------------------
        For Each it In targetItems
            ' Markers are removed before the rows, while the items are still the keys in _map.
            Dim m As GMapMarker = Nothing
            If _map.TryGetValue(it, m) Then
                overlay.Markers.Remove(m)
                _map.Remove(it)
            End If
        Next

        ' ---------------------------------------------------------------------------------------
        ' 行を削除（List -> Array に一旦退避してから AddRange を行う）
        ' ---------------------------------------------------------------------------------------
        lvw.BeginUpdate()

        ' When every row is selected the list is simply cleared. Otherwise the kept items are
        ' copied out, the list is cleared, and the same items are added back in order, which keeps
        ' their _map entries valid.
        If targetIdx.Count >= total Then
            ' --- すべて選択して削除 ---
            lvw.Items.Clear()
        Else
            Dim keep As New List(Of ListViewItem)(total - targetIdx.Count)

            ' --- 削除対象以外のListviewItemsのリストを作成 ---
            For i As Integer = 0 To total - 1
                If Not targetIdx.Contains(i) Then keep.Add(lvw.Items(i))
            Next

            ' --- ListviewItemsを全削除 ---
            lvw.Items.Clear()

            ' --- 再度、対象外のListviewItemsを追加する ---
            lvw.Items.AddRange(keep.ToArray())
        End If

        lvw.EndUpdate()

        If funcReCalc IsNot Nothing Then funcReCalc(lvw, autoReNo)

        RebuildRouteFromListView(lvw, overlay, REBUILD_ALL)

        ' ---------------------------------------------------------------------------------------
        ' 次の選択行を安定選択（削除後の末尾外なら最後の行へ）
        ' ---------------------------------------------------------------------------------------
        If lvw.Items.Count > 0 Then
            ' Selects the row now at the old lowest selected index, or the last row if that index
            ' is past the end. For example, with 5 rows and indices 3 and 4 deleted, Min(3, 2)
            ' selects index 2.
            Dim nextIndex As Integer = Math.Min(firstIndex, lvw.Items.Count - 1)
            If nextIndex < 0 Then nextIndex = 0
            lvw.Items(nextIndex).Selected = True
            lvw.Items(nextIndex).Focused = True
            lvw.EnsureVisible(nextIndex)
        End If

    End Sub

End Module
