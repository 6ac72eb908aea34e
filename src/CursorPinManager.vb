' Places a cursor pin for a track point on a GMap.NET overlay, reading all point data through
' delegates given to the constructor: a count, a (lat, lon) lookup, a heading label per point and
' a pin folder. SetCursorMarkerEX works out the position, a 16-wind direction index from the
' heading label, a tooltip and a bitmap, then hands them to MapMarkerManager and may zoom or
' recenter the map. tinySetCursorMarker is a lighter path that adds a stock Google marker. The
' shared helpers turn bearings or labels into direction indexes that follow the order of
' DIR_LABELS_16.
Imports GMap.NET
Imports GMap.NET.WindowsForms
Imports GMap.NET.WindowsForms.Markers
Imports System.Globalization

Public Class CursorPinManager
    ''' <summary>
    ''' Adds a stock Google marker without clearing the overlay first, so repeated calls leave
    ''' earlier markers in place; an out-of-range index or a null overlay is ignored.
    ''' </summary>
    Public Sub tinySetCursorMarker(index As Integer,
                               markerType As GMap.NET.WindowsForms.Markers.GMarkerGoogleType,
                               cursorOverlay As GMapOverlay)
        Dim count As Integer = _getCount.Invoke()
        If index < 0 OrElse index >= count Then Return
        If cursorOverlay Is Nothing Then Return

        Dim ll = _getLatLon.Invoke(index)
        Dim pos As New PointLatLng(ll.Item1, ll.Item2)

        Dim p As New GMarkerGoogle(pos, markerType)
        cursorOverlay.Markers.Add(p)
        If _gmc IsNot Nothing Then _gmc.Invalidate()

    End Sub

    ''' <summary>
    ''' Turbo_GPX 流儀: カーソルピンを既存オーバーレイに追加するユーティリティ
    ''' </summary>
    Public Sub SetCursorMarkerEX(index As Integer,
                            targetOverlay As GMapOverlay,
                            Optional desiredZoom As Integer = -1,
                            Optional recenterOnlyIfOut As Boolean = True,
                            Optional clearBeforeAdd As Boolean = True,
                            Optional pinBitmap As Bitmap = Nothing,
                            Optional pinSelector As Func(Of Integer, Integer, Bitmap) = Nothing,
                            Optional markerId As String = Nothing,
                            Optional markerTag As Object = Nothing,
                            Optional overrideLat As Double = Double.NaN,
                            Optional overrideLon As Double = Double.NaN)
        ' A missing overlay or delegate, or an index outside 0..count-1, makes the call a silent
        ' no-op.
        If targetOverlay Is Nothing OrElse _getCount Is Nothing OrElse _getLatLon Is Nothing Then Return
        Dim count As Integer = _getCount.Invoke()
        If index < 0 OrElse index >= count Then Return

        Dim lat As Double
        Dim lon As Double
        ' The override position is used only when both overrideLat and overrideLon are set; a
        ' single NaN falls back to the point's own coordinates.
        If Double.IsNaN(overrideLat) OrElse Double.IsNaN(overrideLon) Then
            Dim ll As (Double, Double) = _getLatLon.Invoke(index)
            lat = ll.Item1
            lon = ll.Item2
        Else
            lat = overrideLat
            lon = overrideLon
        End If
        ' A NaN coordinate from the lookup also ends the call, and no marker is drawn.
        If Double.IsNaN(lat) OrElse Double.IsNaN(lon) Then Return

        ' 方角インデックス（任意）
        Dim dirIndex As Integer = -1
        ' A heading label that is empty, unknown or throws gives -1, which the bitmap selectors
        ' receive as "no direction".
        If _getHead IsNot Nothing Then
            Try
                dirIndex = ResolveDirIndexFromHead(_getHead.Invoke(index))
            Catch
                dirIndex = -1
            End Try
        End If

        ' ツールチップ（安全生成）
        Dim tips As String
        Try
            ' MakeMarkerTips formats with the current culture at ten decimals; the fallback uses
            ' the invariant culture at six.
            tips = MakeMarkerTips(index, lat, lon)
        Catch
            tips = "Lat:" & lat.ToString("F6", CultureInfo.InvariantCulture) & " Lon:" & lon.ToString("F6", CultureInfo.InvariantCulture)
        End Try

        ' ビットマップ選択（優先: 外部指定 -> デリゲート -> 内部バンドル）
        Dim bmp As Bitmap = pinBitmap
        ' Bitmap priority is the caller's pinBitmap, then pinSelector(index, dirIndex), then the
        ' folder-based pin. If all give Nothing, the call returns before the overlay is cleared,
        ' so the overlay stays as it was.
        If bmp Is Nothing AndAlso pinSelector IsNot Nothing Then
            Try
                bmp = pinSelector.Invoke(index, dirIndex)
            Catch
                bmp = Nothing
            End Try
        End If
        If bmp Is Nothing Then
            Dim folder As String = Nothing
            If _getCursorPinFolder IsNot Nothing Then
                Try
                    folder = _getCursorPinFolder.Invoke()
                Catch
                    folder = Nothing
                End Try
            End If
            bmp = MapMarkerManager.GetCurrentPinBitmapByDirIndex(folder, dirIndex, True)
        End If
        If bmp Is Nothing Then Return

        Dim id As String = markerId
        ' With no id given, every call passes the same id "cursor" to SetMarkerById.
        If String.IsNullOrEmpty(id) Then id = "cursor"

        If clearBeforeAdd Then MapMarkerManager.ClearMarkers(targetOverlay)

        Dim marker = MapMarkerManager.SetMarkerById(targetOverlay, id, lat, lon,
                                                bmp, tips, 1, Nothing, True,
                                                GMap.NET.WindowsForms.Markers.GMarkerGoogleType.red)
        If marker IsNot Nothing Then
            If markerTag IsNot Nothing Then marker.Tag = markerTag
            ' The control given to the constructor wins over the overlay's own Control; with
            ' neither, the marker is still added but zoom and position are not touched.
            Dim gm As GMap.NET.WindowsForms.GMapControl = If(_gmc, targetOverlay.Control)
            If gm IsNot Nothing Then
                Dim needInvalidate As Boolean = False
                Dim pos As New GMap.NET.PointLatLng(lat, lon)
                ' A desiredZoom below 0 (default -1) keeps the zoom. Recentering happens only when
                ' recenterOnlyIfOut is True and the pin lies outside a non-empty view area, or the
                ' area is empty, so passing False never moves the map.
                If desiredZoom >= 0 AndAlso gm.Zoom <> desiredZoom Then gm.Zoom = desiredZoom : needInvalidate = True
                If recenterOnlyIfOut Then
                    Dim vw = gm.ViewArea
                    If vw.IsEmpty OrElse Not vw.Contains(pos) Then gm.Position = pos : needInvalidate = True
                End If
                ' The control is repainted only when zoom or position actually changed.
                If needInvalidate Then gm.Invalidate()
            End If
        End If
    End Sub

    ' 8方位
    Private Shared ReadOnly DIR_LABELS_8() As String = {
    "N", "NE", "E", "SE", "S", "SW", "W", "NW"
}

    ' 16方位（GetDirectIndexと一致させる）
    Public Shared ReadOnly DIR_LABELS_16() As String = {
    "N", "NNE", "NE", "ENE", "E", "ESE", "SE", "SSE",
    "S", "SSW", "SW", "WSW", "W", "WNW", "NW", "NNW"
}

    ''' <summary>
    ''' The pin appearance settings are plain stored values, and the setters accept any value
    ''' without checking its range.
    ''' </summary>
    Private _PinDiameter As Integer = 36
    Property PinDiameter() As Integer
        Get
            Return _PinDiameter
        End Get
        Set(value As Integer)
            _PinDiameter = value
        End Set
    End Property

    Private _PinOutline As Single = 2
    Property PinOutline() As Single
        Get
            Return _PinOutline
        End Get
        Set(value As Single)
            _PinOutline = value
        End Set
    End Property
    Private _PinColor As Color = System.Drawing.Color.OrangeRed
    Property PinColor() As Color
        Get
            Return _PinColor
        End Get
        Set(value As Color)
            _PinColor = value
        End Set
    End Property

    Private _Use16Wind As Boolean = True
    Property Use16Wind() As Boolean
        Get
            Return _Use16Wind
        End Get
        Set(value As Boolean)
            _Use16Wind = value
        End Set
    End Property

    ''' <summary>
    ''' All delegates are captured once by the constructor. _getLatLon must return latitude first.
    ''' SetCursorMarkerEX tolerates Nothing for _getHead (direction -1) and _getCursorPinFolder
    ''' (null folder).
    ''' </summary>
    Private ReadOnly _getCount As Func(Of Integer)
    Private ReadOnly _getLatLon As Func(Of Integer, (Double, Double)) ' (lat, lon)
    Private ReadOnly _gmc As GMapControl ' null可
    Private ReadOnly _getHead As Func(Of Integer, String)
    Private ReadOnly _getCursorPinFolder As Func(Of String)

    Public Sub New(getCount As Func(Of Integer),
               getLatLon As Func(Of Integer, (Double, Double)),
               getHead As Func(Of Integer, String),
               getCursorPinFolder As Func(Of String),
               Optional gmc As GMapControl = Nothing)
        _getCount = getCount
        _getLatLon = getLatLon
        _getHead = getHead
        _getCursorPinFolder = getCursorPinFolder
        _gmc = gmc
    End Sub

    ' --- 便利関数：Googleマーカー配置（角度バケツが必要なら使う） ---
    Public Shared Function BearingDegrees(lat1 As Double, lon1 As Double, lat2 As Double, lon2 As Double) As Double
        ' Computes the initial great-circle bearing from point 1 to point 2, clockwise from north.
        ' Example (0,0) to (0,1): Δλ = 0.01745 rad, y = 0.01745, x = 0, so Atan2 gives 90, which
        ' is east.
        Dim φ1 = lat1 * Math.PI / 180.0
        Dim φ2 = lat2 * Math.PI / 180.0
        Dim Δλ = (lon2 - lon1) * Math.PI / 180.0

        Dim y = Math.Sin(Δλ) * Math.Cos(φ2)
        Dim x = Math.Cos(φ1) * Math.Sin(φ2) - Math.Sin(φ1) * Math.Cos(φ2) * Math.Cos(Δλ)

        Dim θ = Math.Atan2(y, x) * 180.0 / Math.PI
        ' Atan2 yields -180..180; adding 360 and taking Mod 360 maps this to 0..<360, so -90
        ' becomes 270.
        Return (θ + 360.0) Mod 360.0
    End Function

    ''' <summary>
    ''' Snaps degrees to 16 sectors of 22.5° centred on each label, and the +11.25 offset puts
    ''' 348.75..&lt;11.25 into index 0 (N). Example 350: (350 + 11.25) / 22.5 = 16.06, floor 16, Mod
    ''' 16 gives 0. For -10, VB Mod keeps the sign, so -10 + 360 = 350, which also gives 0.
    ''' </summary>
    Private Shared Function ResolveDirIndexFromDegrees(hd As Double) As Integer
        ' 16方位に丸め
        Return CInt(Math.Floor(((hd Mod 360 + 360) Mod 360 + 11.25) / 22.5)) Mod 16
    End Function

    Public Shared Function ResolveDirIndexFromHead(head As String) As Integer
        If String.IsNullOrEmpty(head) Then Return -1
        ' The match is exact and case-sensitive against DIR_LABELS_16, whose clockwise order from
        ' N makes index × 22.5 the label's bearing. Eight-wind labels such as "NE" map as well (to
        ' 2), since they appear in the 16 list.
        Dim idx As Integer = Array.IndexOf(DIR_LABELS_16, head)
        If idx >= 0 AndAlso idx <= 15 Then Return idx
        Return -1
    End Function

End Class
