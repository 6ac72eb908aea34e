' Draws a radius circle around a track point on a GMapControl and keeps at most one set of circle
' polygons per overlay id. DrawDistanceCircleByIndex checks the index through caller-supplied
' count and coordinate delegates, then passes the centre to DrawDistanceCircle. That method finds
' or creates the overlay, replaces its polygons with one built by CreateCirclePolygon and
' refreshes the map. ClearDistanceCircle and HasDistanceCircle look the overlay up by the same id,
' so draw, clear and test must use one overlay id consistently.
Imports GMap.NET
Imports GMap.NET.WindowsForms

' ============================================================
'  Distance Circle Module (Standalone)
'  - Google Maps の中心マーカーから一定距離の円を描画する
'  - GMapControl へ依存。クラス変数は参照しません
'  - 必要なものはすべて引数で受け取る形に統一
'  - 描画元 index の決定は Module 内部で実施
' ============================================================
Public Module DistanceCircleModule

    Public Const DEFAULT_OVERLAY_ID As String = "distance_circle"
    Public Const DEFAULT_SEGMENTS As Integer = 64

    ' ============================================================
    '  デリゲート定義
    ' ============================================================
    Public Delegate Function GetItemCountDelegate() As Integer
    ''' <summary>
    ''' A False return means the point has no usable coordinates, and DrawDistanceCircleByIndex then
    ''' draws nothing and returns False.
    ''' </summary>
    Public Delegate Function TryGetLatLonDelegate(index As Integer, ByRef lat As Double, ByRef lon As Double) As Boolean

    ' ============================================================
    '  メイン API: 単発の距離サークルを描画 / クリア
    ' ============================================================
    Public Function DrawDistanceCircleByIndex(
        map As GMapControl,
        index As Integer,
        radiusMeter As Double,
        fillBrush As Brush,
        strokePen As Pen,
        getCount As GetItemCountDelegate,
        tryGetLatLon As TryGetLatLonDelegate,
        Optional overlayId As String = DEFAULT_OVERLAY_ID,
        Optional segments As Integer = DEFAULT_SEGMENTS) As Boolean

        ' Returns False without touching the map when the map or a delegate is missing, the radius
        ' is zero or less, the data is empty or the index lies outside 0..total-1. True means a
        ' circle was drawn.
        If map Is Nothing Then Return False
        If radiusMeter <= 0 Then Return False
        If getCount Is Nothing OrElse tryGetLatLon Is Nothing Then Return False

        Dim total As Integer = getCount()
        If total <= 0 Then Return False
        If index < 0 OrElse index >= total Then Return False

        Dim lat As Double = 0.0
        Dim lon As Double = 0.0
        If Not tryGetLatLon(index, lat, lon) Then Return False

        Dim center As New PointLatLng(lat, lon)
        DrawDistanceCircle(map, center, radiusMeter, fillBrush, strokePen, overlayId, segments)
        Return True
    End Function

    ''' <summary>
    ''' 中心座標を PointLatLng で渡す下位 API
    ''' </summary>
    Public Sub DrawDistanceCircle(
        map As GMapControl,
        center As PointLatLng,
        radiusMeter As Double,
        fillBrush As Brush,
        strokePen As Pen,
        Optional overlayId As String = DEFAULT_OVERLAY_ID,
        Optional segments As Integer = DEFAULT_SEGMENTS)

        If map Is Nothing Then Return
        If radiusMeter <= 0 Then Return

        Dim overlay = EnsureOverlay(map, overlayId)
        ' Clearing every polygon first makes a redraw replace the previous circle; any other
        ' polygon placed in this overlay is removed as well.
        overlay.Polygons.Clear()

        Dim poly As GMapPolygon = CreateCirclePolygon(center, radiusMeter, segments)
        ' A null brush or pen leaves the polygon's default fill or stroke in place.
        If fillBrush IsNot Nothing Then poly.Fill = fillBrush
        If strokePen IsNot Nothing Then poly.Stroke = strokePen
        overlay.Polygons.Add(poly)

        map.Refresh()
    End Sub
    Public Sub ClearDistanceCircle(map As GMapControl, mnu As ToolStripMenuItem, Optional overlayId As String = DEFAULT_OVERLAY_ID)
        If map Is Nothing Then Return

        Dim overlay = GetOverlay(map, overlayId)
        If overlay Is Nothing Then Return

        ' The menu item is unchecked only when the overlay exists, and it is used without a null
        ' check, so a menu item must be passed.
        mnu.Checked = False
        overlay.Polygons.Clear()
        map.Refresh()
    End Sub

    ''' <summary>
    ''' 円形 GMapPolygon を生成する（球面の簡易近似）
    ''' </summary>
    Public Function CreateCirclePolygon(center As PointLatLng, radiusMeter As Double, segments As Integer) As GMapPolygon
        Dim n As Integer = segments
        ' Fewer than 8 segments is raised to 8, so a zero or negative count still gives an
        ' octagon.
        If n < 8 Then n = 8

        Dim pts As New List(Of PointLatLng)
        ' Uses a flat local approximation: metre offsets are divided by the Earth radius (6378137
        ' m) for latitude, and also by cos(latitude) for longitude. Example, 100 m at 35°: dLat ≈
        ' 0.000898° and the east offset ≈ 0.001097°.
        Dim rEarth As Double = 6378137.0
        Dim latRad As Double = center.Lat * Math.PI / 180.0
        Dim cosLat As Double = Math.Cos(latRad)

        ' The loop runs 0 To n, giving n+1 points; the last point (theta = 2π) repeats the first
        ' and closes the ring.
        For i As Integer = 0 To n
            Dim theta As Double = CDbl(i) / n * 2.0 * Math.PI
            Dim dx As Double = radiusMeter * Math.Cos(theta)
            Dim dy As Double = radiusMeter * Math.Sin(theta)
            Dim dLat As Double = dy / rEarth
            Dim dLon As Double = dx / (rEarth * cosLat)
            Dim lat2 As Double = center.Lat + dLat * 180.0 / Math.PI
            Dim lon2 As Double = center.Lng + dLon * 180.0 / Math.PI
            pts.Add(New PointLatLng(lat2, lon2))
        Next

        ' The polygon is always named DEFAULT_OVERLAY_ID, whatever overlay it is later added to.
        Return New GMapPolygon(pts, DEFAULT_OVERLAY_ID)
    End Function


    ' ============================================================
    '  Private Helper
    ' ============================================================
    Private Function EnsureOverlay(map As GMapControl, overlayId As String) As GMapOverlay
        ' Reuses the first overlay with a matching id; otherwise it appends a new one to the end
        ' of map.Overlays.
        Dim ovr As GMapOverlay = GetOverlay(map, overlayId)
        If ovr IsNot Nothing Then Return ovr
        ovr = New GMapOverlay(overlayId)
        map.Overlays.Add(ovr)
        Return ovr
    End Function
    Private Function GetOverlay(map As GMapControl, overlayId As String) As GMapOverlay
        If map Is Nothing Then Return Nothing
        ' A Nothing id is looked up as "".
        If overlayId Is Nothing Then overlayId = ""

        For Each ovr As GMapOverlay In map.Overlays
            If ovr IsNot Nothing AndAlso ovr.Id = overlayId Then
                Return ovr
            End If
        Next

        Return Nothing
    End Function
    Public Function HasDistanceCircle(
    map As GMapControl,
    Optional overlayId As String = DEFAULT_OVERLAY_ID) As Boolean

        If map Is Nothing Then Return False

        ' overlay を検索
        Dim overlay As GMapOverlay = Nothing
        For Each ovr As GMapOverlay In map.Overlays
            If ovr IsNot Nothing AndAlso ovr.Id = overlayId Then
                overlay = ovr
                Exit For
            End If
        Next

        If overlay Is Nothing Then Return False
        If overlay.Polygons Is Nothing Then Return False

        ' distance circle は polygon が存在すれば OK
        Return (overlay.Polygons.Count > 0)
    End Function

End Module
