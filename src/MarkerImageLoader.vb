' Creates GMap.NET markers from image files and keeps each loaded Bitmap in a path-keyed cache
' shared by all markers. AddImageMarker takes a caller bitmap or loads one through GetOrLoadIcon,
' and offsets it by an anchor mode through CalcAnchorOffset. When no image is available, it falls
' back to a standard GMarkerGoogle pin. ClearMarkerImageCache disposes every cached bitmap and
' empties the cache.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.IO
Imports GMap.NET
Imports GMap.NET.WindowsForms
Imports GMap.NET.WindowsForms.Markers

Public Module MarkerImageLoader

    ''' <summary>
    ''' Keys are file paths compared case-insensitively. The cache owns the bitmaps, and many
    ''' markers may reference the same one at once.
    ''' </summary>
    Private ReadOnly imageCache As New Dictionary(Of String, Bitmap)(StringComparer.OrdinalIgnoreCase)

    Public Const ANCHOR_CENTER As Integer = 0
    Public Const ANCHOR_BOTTOM_CENTER As Integer = 1
    Public Const ANCHOR_TOP_LEFT As Integer = 2
    Public Const ANCHOR_TOP_CENTER As Integer = 3
    Public Const ANCHOR_CUSTOM As Integer = 99

    '----------------------------------------------------------
    '  画像キャッシュクリア
    '----------------------------------------------------------
    Public Sub ClearMarkerImageCache()
        ' Bitmap を Dispose してから Dictionary をクリア
        For Each kvp In imageCache
            ' Disposing affects any marker still drawing a cached bitmap, so clearing belongs
            ' after those markers are removed.
            If kvp.Value IsNot Nothing Then
                kvp.Value.Dispose()
            End If
        Next
        imageCache.Clear()
    End Sub

    '----------------------------------------------------------
    ' ファイルパスから Bitmap をロード（キャッシュ利用）
    ' 失敗時は Nothing を返す
    '----------------------------------------------------------
    Private Function GetOrLoadIcon(imagePath As String) As Bitmap
        If String.IsNullOrWhiteSpace(imagePath) Then Return Nothing
        ' Existence is checked before the cache, so a cached path whose file has since been
        ' deleted returns Nothing.
        If Not File.Exists(imagePath) Then Return Nothing

        Dim bmp As Bitmap = Nothing
        If imageCache.TryGetValue(imagePath, bmp) Then
            Return bmp
        End If

        Try
            ' The file-backed bitmap is cloned and then disposed at End Using, and the clone goes
            ' into the cache. Load failures return Nothing and are not cached, so the next call
            ' tries again.
            Using tmp As New Bitmap(imagePath)
                bmp = CType(tmp.Clone(), Bitmap)
            End Using
            imageCache(imagePath) = bmp
        Catch
            bmp = Nothing
        End Try

        Return bmp
    End Function

    '----------------------------------------------------------
    '   offset設定
    '----------------------------------------------------------
    Private Function CalcAnchorOffset(icon As Bitmap, anchorMode As Integer, customOffset As Point) As Point

        ' A null icon gives a zero size, so every built-in mode yields the offset (0, 0).
        Dim w As Integer = If(icon Is Nothing, 0, icon.Width)
        Dim h As Integer = If(icon Is Nothing, 0, icon.Height)

        Select Case anchorMode

            ' Offsets are in pixels from the map point to the image's top-left corner. A 32x48
            ' icon gives (-16, -24) when centred and (-16, -48) when bottom-centred.
            Case ANCHOR_CENTER
                ' 真ん中に合わせる（推奨）
                Return New Point(-w \ 2, -h \ 2)

            Case ANCHOR_BOTTOM_CENTER
                ' 足の先端を真下に合わせる（POI向け）
                Return New Point(-w \ 2, -h)

            Case ANCHOR_TOP_LEFT
                ' 左上に置く（HUD / UI 用）
                Return New Point(0, 0)

            Case ANCHOR_TOP_CENTER
                Return New Point(-w \ 2, 0)

            Case ANCHOR_CUSTOM
                Return customOffset

            ' Unknown modes use the bottom-centre offset.
            Case Else
                ' デフォルトは足元（旧仕様）
                Return New Point(-w \ 2, -h)
        End Select
    End Function

    '----------------------------------------------------------
    ' 画像アイコンマーカーを追加（lat/lng 版）
    ' fallbackType にデフォルトマーカー種別を指定可能
    '----------------------------------------------------------
    Public Function AddImageMarker(
            overlay As GMapOverlay,
            lat As Double,
            lng As Double,
            imagePath As String,
            Optional tip As String = "",
            Optional anchorMode As Integer = ANCHOR_BOTTOM_CENTER,
            Optional customOffset As Point = Nothing,
            Optional isHitTestVisible As Boolean = True,
            Optional fallbackType As GMarkerGoogleType = GMarkerGoogleType.red,
            Optional bmp As Bitmap = Nothing) As GMapMarker

        If overlay Is Nothing Then Return Nothing
        ' A missing overlay or a NaN coordinate adds nothing and returns Nothing.
        If Double.IsNaN(lat) OrElse Double.IsNaN(lng) Then Return Nothing

        Dim icon As Bitmap = Nothing

        ' 渡された bitmap があればそれを使い、なければファイルから読み込む
        Dim pos As New GMap.NET.PointLatLng(lat, lng)
        Try
            ' A caller bitmap takes precedence and bypasses the cache.
            If bmp IsNot Nothing Then
                icon = bmp
            Else
                icon = GetOrLoadIcon(imagePath)
            End If
        Catch
            icon = Nothing
        End Try

        Dim marker As GMapMarker
        If icon IsNot Nothing Then
            ' Only image markers get the anchor offset; the fallback pin is created without one.
            marker = New GMarkerGoogle(pos, icon)
            marker.Offset = CalcAnchorOffset(icon, anchorMode, customOffset)
        Else
            marker = New GMarkerGoogle(pos, fallbackType)
        End If

        ' A Nothing tip becomes an empty string, used for both the tooltip and the Tag.
        marker.ToolTipText = If(tip, String.Empty)
        marker.ToolTipMode = MarkerTooltipMode.OnMouseOver
        marker.IsHitTestVisible = isHitTestVisible
        marker.Tag = If(tip, String.Empty)

        overlay.Markers.Add(marker)
        Return marker
    End Function

    '----------------------------------------------------------
    ' 画像アイコンマーカーを追加（PointLatLng 版）薄いラッパー
    '----------------------------------------------------------
    Public Function AddImageMarker(
        overlay As GMapOverlay,
        pos As PointLatLng,
        imagePath As String,
        Optional tip As String = "",
        Optional anchorMode As Integer = ANCHOR_BOTTOM_CENTER,
        Optional customOffset As Point = Nothing,
        Optional isHitTestVisible As Boolean = True
    ) As GMapMarker

        ' Passes the red pin as the fallback and no bitmap, so this overload always loads from
        ' imagePath.
        Return AddImageMarker(
        overlay,
        pos.Lat,
        pos.Lng,
        imagePath,
        tip,
        anchorMode,
        customOffset,
        isHitTestVisible,
        GMarkerGoogleType.red,
        Nothing
    )

    End Function

End Module
