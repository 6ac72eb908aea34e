' Keeps GMap markers addressable by a string ID and supplies the pin bitmaps they show.
' SetMarkerById looks up an existing marker through the T_MARKER_META stored in its Tag and
' computes a pixel anchor offset. It then adds a new marker, updates the old one in place, or
' replaces it, depending on whether the bitmap reference or fallback type still matches. Bitmaps
' loaded from files and generated pins sit in two module-level caches and are shared by reference,
' which is what lets the in-place update path match. ClearBitmapCache disposes every cached
' bitmap.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices
Imports GMap.NET.WindowsForms
Imports GMap.NET.WindowsForms.Markers
Imports GMap.NET

''' <summary>
''' Map上のマーカーをID単位で一元制御するマネージャ
''' </summary>
Public Module MapMarkerManager


#Region "Definitions"

    ''' <summary>
    ''' マーカー情報
    ''' </summary>
    Public NotInheritable Class T_MARKER_META
        ''' <summary>
        ''' Key that FindMarkerById compares ordinally (case-sensitive); CreateMarkerMeta turns a
        ''' null ID into an empty string.
        ''' </summary>
        Public MarkerId As String = ""
        ''' <summary>
        ''' Decides which field IsSameMarkerBitmap compares: BitmapRef when True, FallbackType when
        ''' False.
        ''' </summary>
        Public UsesBitmap As Boolean = False
        ''' <summary>
        ''' Only ever compared by reference, never by pixel content.
        ''' </summary>
        Public BitmapRef As Bitmap = Nothing
        ''' <summary>
        ''' Stored even for bitmap markers, but consulted only when UsesBitmap is False.
        ''' </summary>
        Public FallbackType As GMarkerGoogleType = GMarkerGoogleType.red_dot
    End Class

    ''' <summary>
    ''' ピン画像サイズ基準
    ''' </summary>
    Public Const ANCHOR_CENTER As Integer = 0
    ''' <summary>
    ''' Default anchor of SetMarkerById, and also what CalcAnchorOffset returns for any unrecognised
    ''' mode: the bottom middle of the bitmap sits on the coordinate.
    ''' </summary>
    Public Const ANCHOR_BOTTOM_CENTER As Integer = 1
    Public Const ANCHOR_TOP_LEFT As Integer = 2
    Public Const ANCHOR_TOP_CENTER As Integer = 3
    ''' <summary>
    ''' With this mode the caller's customOffset is passed through unchanged, ignoring the bitmap
    ''' size.
    ''' </summary>
    Public Const ANCHOR_CUSTOM As Integer = 99

    ''' <summary>
    ''' マーカーID
    ''' </summary>
    Public Const MARKER_ID_CURSOR As String = "cursor"
    ''' <summary>
    ''' All marker IDs are matched with ordinal comparison, so "Ghost" and "ghost" would be
    ''' different markers.
    ''' </summary>
    Public Const MARKER_ID_GHOST As String = "ghost"
    Public Const MARKER_ID_START As String = "start"
    Public Const MARKER_ID_END As String = "end"
    Public Const MARKER_ID_EDIT As String = "edit"

    ''' <summary>
    ''' Direction indexes 0–15 are written as 01–16 through this pattern; the index is shifted by
    ''' one in GetPin16FilePath.
    ''' </summary>
    Private Const PIN16_FILE_PATTERN As String = "pin16_{0:00}.png"
    ''' <summary>
    ''' Name used for any direction index outside 0–15, i.e. a pin without a direction.
    ''' </summary>
    Private Const PIN16_FILE_NONE As String = "pin16_00.png"

    ''' <summary>
    ''' With diameter 36 the generated pin is 40 px wide and 72 px high, because the stem is CInt(36
    ''' * 0.9) = 32 and 4 px of margin is added.
    ''' </summary>
    Private Const DEFAULT_GEN_PIN_DIAMETER As Integer = 36
    Private Const DEFAULT_GEN_PIN_LINEWIDTH As Single = 2.0F
    Private ReadOnly DEFAULT_GEN_PIN_COLOR As Color = Color.DodgerBlue

#End Region


#Region "Fields"

    ''' <summary>
    ''' ディスクから読んだPNGのキャッシュ
    ''' </summary>
    Private ReadOnly fileBitmapCache As New Dictionary(Of String, Bitmap)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' 生成したBitmapのキャッシュ
    ''' </summary>
    Private ReadOnly generatedBitmapCache As New Dictionary(Of String, Bitmap)(StringComparer.Ordinal)

#End Region


#Region "Public Methods"

    ''' <summary>
    ''' ID単位のマーカー更新を行う
    ''' </summary>
    ''' <param name="overlay">マーカーを格納するOverlay</param>
    ''' <param name="markerId">マーカーを特定する固有Key</param>
    ''' <param name="lat">緯度</param>
    ''' <param name="lng">経度</param>
    ''' <param name="bmp">ピン画像</param>
    ''' <param name="tip">表示するテキスト</param>
    ''' <param name="anchorMode">ピン位置（ANCHOR定数）</param>
    ''' <param name="customOffset">anchorMode=ANCHOR_CUSTOM時の任意px補正</param>
    ''' <param name="isHitTestVisible">当たり判定を行う場合、True</param>
    ''' <returns>設定したマーカー</returns>
    Public Function SetMarkerById(overlay As GMapOverlay, markerId As String, lat As Double, lng As Double, bmp As Bitmap, Optional tip As String = "", Optional anchorMode As Integer = ANCHOR_BOTTOM_CENTER, Optional customOffset As Point = Nothing, Optional isHitTestVisible As Boolean = True, Optional fallbackType As GMarkerGoogleType = GMarkerGoogleType.red_dot) As GMapMarker

        ' Invalid arguments return Nothing without touching the overlay.
        If overlay Is Nothing Then Return Nothing
        If String.IsNullOrEmpty(markerId) Then Return Nothing
        ' NaN coordinates are rejected before any lookup, so an existing marker with this ID stays
        ' where it was.
        If Double.IsNaN(lat) OrElse Double.IsNaN(lng) Then
            Return Nothing
        End If

        '既存マーカーを検索
        Dim oldMarker As GMapMarker = FindMarkerById(overlay, markerId)


        CM.DebOut($"[GST][CHK][ID:{markerId}][OLD:{oldMarker IsNot Nothing}][CNT:{overlay.Markers.Count}]", CM.LVL_DEBUG)

        'アンカー設定
        Dim offset As Point = CalcAnchorOffset(bmp, anchorMode, customOffset)

        ' No marker with this ID yet: build one and append it to the overlay.
        If oldMarker Is Nothing Then

            '初めての場合、新規追加

            'マーカー作成
            Dim newMarker As GMapMarker = CreateMarkerCore(lat, lng, markerId, bmp, tip, offset, isHitTestVisible, fallbackType)
            If newMarker Is Nothing Then Return Nothing
            'マーカー追加
            overlay.Markers.Add(newMarker)
            Return newMarker

        End If

        ' Reference comparison means callers must pass the same Bitmap instance (for example from
        ' the caches here) to get an in-place update; an equal-looking new instance takes the
        ' replace path.
        If IsSameMarkerBitmap(oldMarker, bmp, fallbackType) Then

            '同じビットマップなら既存マーカーを更新のみ

            'マーカー情報更新
            UpdateMarkerCore(oldMarker, lat, lng, markerId, tip, offset, isHitTestVisible, bmp, fallbackType)
            Return oldMarker

        Else

            '異なるビットマップならば既存マーカーを削除して新規マーカーを作成

            'マーカー情報更新
            overlay.Markers.Remove(oldMarker)
            ' The marker type binds its image at construction, so a different image needs a new
            ' marker; the old one has already been removed.
            Dim newMarker As GMapMarker = CreateMarkerCore(lat, lng, markerId, bmp, tip, offset, isHitTestVisible, fallbackType)
            If newMarker Is Nothing Then Return Nothing
            overlay.Markers.Add(newMarker)
            Return newMarker

        End If


    End Function

    ''' <summary>
    ''' ID単位のマーカー削除を行う
    ''' </summary>
    ''' <param name="overlay">マーカーを格納するOverlay</param>
    ''' <param name="markerId">マーカーを特定する固有Key</param>
    Public Sub RemoveMarkerById(overlay As GMapOverlay, markerId As String)

        If overlay Is Nothing Then Exit Sub
        If String.IsNullOrEmpty(markerId) Then Exit Sub

        ' Finds only the first marker with this ID; any further duplicates stay in the overlay.
        Dim marker As GMapMarker = FindMarkerById(overlay, markerId)
        If marker Is Nothing Then Exit Sub

        overlay.Markers.Remove(marker)

    End Sub

    ''' <summary>
    ''' Overlayに登録されたマーカを削除する
    ''' </summary>
    ''' <param name="overlay">マーカーを格納するOverlay</param>
    Public Sub ClearMarkers(overlay As GMapOverlay)

        If overlay Is Nothing Then Exit Sub

        ' Removes every marker, including ones without ID metadata; bitmaps are not disposed
        ' because the caches still own them.
        overlay.Markers.Clear()

    End Sub

    ''' <summary>
    ''' 任意のPathからビットマップを読み込む
    ''' </summary>
    ''' <param name="filePath">読み込むファイルPath</param>
    ''' <returns>Bitmap</returns>
    Public Function GetBitmapFromFile(filePath As String) As Bitmap

        '読み込みファイルチェック
        Dim ckr As T_FILE_CHECK_RESULT = CheckImportFile(filePath, E_IMPORT_FILE_KIND.BITMAP)
        ' The file check runs before the cache lookup, so a cached path whose file fails the check
        ' now returns Nothing.
        If ckr.IsOk = False Then Return Nothing

        Dim cacheBmp As Bitmap = Nothing
        ' Keys are the path strings compared case-insensitively, so two different spellings of one
        ' file (relative and absolute) get separate entries.
        If fileBitmapCache.TryGetValue(filePath, cacheBmp) Then
            'キャッシュバッファにあればリターン
            Return cacheBmp
        End If

        'ファイルから読み込む
        cacheBmp = LoadBitmapFromFileCore(filePath)
        ' A failed load is not cached, so the next call for that path tries the disk again.
        If cacheBmp IsNot Nothing Then
            fileBitmapCache(filePath) = cacheBmp
        End If

        'キャッシュバッファに登録してリターン
        Return cacheBmp

    End Function

    ''' <summary>
    ''' 生成済みBitmap取得
    ''' </summary>
    ''' <param name="cacheKey">一位識別子</param>
    ''' <param name="factory">cacheKeyから取得できなかった場合に実行するBitmap作成処理</param>
    ''' <returns>Bitmap</returns>
    Public Function GetGeneratedBitmap(cacheKey As String, factory As Func(Of Bitmap)) As Bitmap

        ' A blank key or missing factory returns Nothing without running anything.
        If String.IsNullOrWhiteSpace(cacheKey) Then Return Nothing
        If factory Is Nothing Then Return Nothing

        Dim cacheBmp As Bitmap = Nothing
        If generatedBitmapCache.TryGetValue(cacheKey, cacheBmp) Then
            Return cacheBmp
        End If

        ' Exceptions from the factory are swallowed and yield Nothing, which is not cached, so the
        ' factory runs again on the next request.
        Try
            cacheBmp = factory.Invoke()
        Catch

            cacheBmp = Nothing

        End Try
        If cacheBmp IsNot Nothing Then
            generatedBitmapCache(cacheKey) = cacheBmp
        End If
        Return cacheBmp

    End Function

    ''' <summary>
    ''' 指定フォルダ内の DirIndex に対応するピン画像を返す。
    ''' 優先順位:
    '''   1) 実ファイル (pin16_XX.png)
    '''   2) 生成Enable(既定)なら循環メソッドで生成
    '''   3) DirIndexが範囲外なら向きなしアイコンを生成
    ''' </summary>
    ''' <param name="folderPath">ベースPath</param>
    ''' <param name="dirIndex">マーカーのDirIndex</param>
    ''' <param name="fallbackToGenerated">なかった場合に動的生成を行うならTrue</param>
    ''' <returns>Bitmap</returns>
    Public Function GetCurrentPinBitmapByDirIndex(folderPath As String, dirIndex As Integer, Optional fallbackToGenerated As Boolean = True) As Bitmap

        'Fileから取得
        Dim fileBmp As Bitmap = GetBitmapFromFile(GetPin16FilePath(folderPath, dirIndex))
        ' A real file in the folder always wins over a generated pin.
        If fileBmp IsNot Nothing Then Return fileBmp

        If fallbackToGenerated = False Then Return Nothing

        ' Indexes 0–15 are sixteen compass steps of 22.5°: for example, dirIndex 4 gives key
        ' "PIN16GEN:04" and heading 90°, so the arrow points east. Any other index shares the
        ' single "PIN16GEN:NONE" arrowless pin.
        If 0 <= dirIndex AndAlso dirIndex <= 15 Then

            '向きに対応したマーカーを生成する場合

            '向きに対応したマーカーを生成してreturn
            Dim key As String = "PIN16GEN:" & dirIndex.ToString("00")
            Return GetGeneratedBitmap(key, Function() CreateBigPinBitmap(DEFAULT_GEN_PIN_DIAMETER, DEFAULT_GEN_PIN_LINEWIDTH, DEFAULT_GEN_PIN_COLOR, dirIndex * 22.5))

        Else

            '向きなしのマーカーを生成する場合

            '向きなしのマーカーを生成してreturn
            Return GetGeneratedBitmap("PIN16GEN:NONE", Function() CreateBigPinBitmap(DEFAULT_GEN_PIN_DIAMETER, DEFAULT_GEN_PIN_LINEWIDTH, DEFAULT_GEN_PIN_COLOR))

        End If

    End Function

    ''' <summary>
    ''' ビットマップキャッシュの破棄
    ''' </summary>
    Public Sub ClearBitmapCache()

        ' The caches own every bitmap they hand out; after disposal and clearing, later requests
        ' create fresh instances, which fail the reference check in SetMarkerById, so markers get
        ' rebuilt on their next update.
        DisposeBitmapDictionary(fileBitmapCache)
        DisposeBitmapDictionary(generatedBitmapCache)

    End Sub

    ''' <summary>
    ''' 指定のアンカーに応じた表示ポイント計算
    ''' </summary>
    ''' <param name="icon">ピン画像</param>
    ''' <param name="anchorMode">アンカーモード</param>
    ''' <param name="customOffset">customOffset任意</param>
    ''' <returns>表示ポイント</returns>
    Public Function CalcAnchorOffset(icon As Bitmap, anchorMode As Integer, customOffset As Point) As Point

        ' A null icon counts as 0×0, so every built-in mode then gives (0,0).
        Dim w As Integer = If(icon Is Nothing, 0, icon.Width)
        Dim h As Integer = If(icon Is Nothing, 0, icon.Height)

        Select Case anchorMode
            Case ANCHOR_CENTER
                ' Integer division truncates: for the generated 40×72 pin this gives (-20,-36).
                Return New Point(-w \ 2, -h \ 2)
            Case ANCHOR_BOTTOM_CENTER
                ' For the generated 40×72 pin this gives (-20,-72), putting the bottom edge on the
                ' coordinate; the stem tip itself is drawn 2 px above that edge.
                Return New Point(-w \ 2, -h)
            Case ANCHOR_TOP_LEFT
                Return New Point(0, 0)
            Case ANCHOR_TOP_CENTER
                Return New Point(-w \ 2, 0)
            Case ANCHOR_CUSTOM
                Return customOffset
            Case Else
                Return New Point(-w \ 2, -h)  'Default ANCHOR_BOTTOM_CENTER
        End Select

    End Function

#End Region


#Region "Private Methods"

    ''' <summary>
    ''' ID単位でマーカーを検索する
    ''' </summary>
    ''' <param name="overlay">検索対象overlay</param>
    ''' <param name="markerId">検索ID</param>
    ''' <returns>該当するマーカーGMapMarker(無かった場合は nothing)</returns>
    Private Function FindMarkerById(overlay As GMapOverlay, markerId As String) As GMapMarker

        If overlay Is Nothing Then Return Nothing
        If String.IsNullOrEmpty(markerId) Then Return Nothing

        ' Linear scan in overlay order; the first marker whose ID matches wins.
        For i As Integer = 0 To overlay.Markers.Count - 1

            Dim mk As GMapMarker = overlay.Markers(i)
            If mk Is Nothing Then Continue For

            Dim meta As T_MARKER_META = TryCast(mk.Tag, T_MARKER_META)

            ' Markers with metadata are matched by MarkerId only; a plain-string Tag is accepted
            ' too, so markers tagged with a bare ID string can also be found.
            If meta IsNot Nothing Then
                If String.Equals(meta.MarkerId, markerId, StringComparison.Ordinal) = False Then Continue For
                Return mk
            Else
                ' TryCast gives Nothing for any other Tag type, which never equals a non-empty
                ' markerId, so such markers are skipped.
                If String.Equals(TryCast(mk.Tag, String), markerId, StringComparison.Ordinal) = False Then Continue For
                Return mk
            End If

        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' マーカーオブジェクトの生成を行う
    ''' </summary>
    ''' <param name="lat">緯度</param>
    ''' <param name="lng">経度</param>
    ''' <param name="markerId">マーカーID</param>
    ''' <param name="bmp">ピン画像</param>
    ''' <param name="tip">表示テキスト</param>
    ''' <param name="ofs">表示ポイント</param>
    ''' <param name="isHitTestVisible">当たり判定を行う場合True</param>
    ''' <returns>Create markerオブジェクト</returns>
    Private Function CreateMarkerCore(lat As Double, lng As Double, markerId As String, bmp As Bitmap, tip As String, ofs As Point, isHitTestVisible As Boolean, fallbackType As GMarkerGoogleType) As GMapMarker

        Dim pos As New PointLatLng(lat, lng)
        Dim mk As GMapMarker = Nothing

        ' The anchor offset is applied only to bitmap markers; built-in fallback markers keep
        ' whatever offset the library gives them.
        If bmp IsNot Nothing Then
            mk = New GMarkerGoogle(pos, bmp)
            mk.Offset = ofs
        Else
            mk = New GMarkerGoogle(pos, fallbackType)
        End If

        mk.ToolTipText = If(tip, "")
        mk.ToolTipMode = MarkerTooltipMode.OnMouseOver
        mk.IsHitTestVisible = isHitTestVisible
        ' This metadata is what FindMarkerById and IsSameMarkerBitmap read later.
        mk.Tag = CreateMarkerMeta(markerId, bmp, fallbackType)

        Return mk

    End Function

    ''' <summary>
    ''' マーカーオブジェクトの更新を行う
    ''' </summary>
    ''' <param name="mk">更新マーカーオブジェクト</param>
    ''' <param name="lat">緯度</param>
    ''' <param name="lng">経度</param>
    ''' <param name="markerId">マーカーID</param>
    ''' <param name="tip">表示テキスト</param>
    ''' <param name="ofs">表示ポイント</param>
    ''' <param name="isHitTestVisible">当たり判定を行う場合、True</param>
    ''' <param name="bmp">ピン画像</param>
    Private Sub UpdateMarkerCore(mk As GMapMarker, lat As Double, lng As Double, markerId As String, tip As String, ofs As Point, isHitTestVisible As Boolean, bmp As Bitmap, fallbackType As GMarkerGoogleType)

        If mk Is Nothing Then Exit Sub

        'マーカー情報書き込み
        mk.Position = New PointLatLng(lat, lng)
        mk.ToolTipText = If(tip, "")
        mk.ToolTipMode = MarkerTooltipMode.OnMouseOver
        mk.IsHitTestVisible = isHitTestVisible
        If bmp IsNot Nothing Then mk.Offset = ofs       'ビットマップが存在する場合のみoffset更新
        ' Metadata is rebuilt each time; this path is reached only when the bitmap reference or
        ' fallback type already matches.
        mk.Tag = CreateMarkerMeta(markerId, bmp, fallbackType)

    End Sub

    ''' <summary>
    ''' ビットマップ同一判定(参照)
    ''' </summary>
    ''' <param name="mk">更新マーカーオブジェクト</param>
    ''' <param name="bmp">判定対象ビットマップ</param>
    ''' <returns>Bitmap一致=True</returns>
    Private Function IsSameMarkerBitmap(mk As GMapMarker, bmp As Bitmap, fallbackType As GMarkerGoogleType) As Boolean

        If mk Is Nothing Then Return False

        Dim meta As T_MARKER_META = TryCast(mk.Tag, T_MARKER_META)
        If meta Is Nothing Then Return False

        ' A switch between bitmap and fallback marker is always reported as different, forcing a
        ' replacement.
        If meta.UsesBitmap Then
            If bmp Is Nothing Then Return False
            Return ReferenceEquals(meta.BitmapRef, bmp)
        Else
            If bmp IsNot Nothing Then Return False
            Return meta.FallbackType = fallbackType
        End If

    End Function

    ''' <summary>
    ''' メタ情報生成
    ''' </summary>
    ''' <param name="markerId">マーカーID</param>
    ''' <param name="bmp">参照ビットマップ</param>
    ''' <param name="fallbackType">標準マーカータイプ</param>
    ''' <returns>metaデータ</returns>
    Private Function CreateMarkerMeta(markerId As String, bmp As Bitmap, fallbackType As GMarkerGoogleType) As T_MARKER_META

        ' UsesBitmap is derived from the bitmap, so it cannot disagree with BitmapRef.
        Return New T_MARKER_META() With {.MarkerId = If(markerId, ""), .UsesBitmap = (bmp IsNot Nothing), .BitmapRef = bmp, .FallbackType = fallbackType}

    End Function

    ''' <summary>
    ''' Fileからビットマップを作成する(Pngは透明部がもっと透明黒くなるため対策)
    ''' </summary>
    ''' <param name="filePath">ファイルパス</param>
    ''' <returns>読み込むBitmap(なければnothing)</returns>
    Private Function LoadBitmapFromFileCore(filePath As String) As Bitmap

        If String.IsNullOrWhiteSpace(filePath) Then Return Nothing
        ' A missing file or any load error returns Nothing instead of throwing.
        If IO.File.Exists(filePath) = False Then Return Nothing

        Try

            ' The image is copied into a new premultiplied 32-bit bitmap so the result does not
            ' depend on the stream, which GDI+ would otherwise need kept open for the image's
            ' lifetime.
            Using fs As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read)
                Using img As Image = Image.FromStream(fs, True, True)

                    Dim dst As New Bitmap(img.Width, img.Height, PixelFormat.Format32bppPArgb)
                    Using g As Graphics = Graphics.FromImage(dst)

                        g.SmoothingMode = SmoothingMode.AntiAlias
                        g.PixelOffsetMode = PixelOffsetMode.HighQuality
                        g.InterpolationMode = InterpolationMode.HighQualityBicubic
                        g.CompositingQuality = CompositingQuality.HighQuality

                        g.DrawImage(img, 0, 0, img.Width, img.Height)
                    End Using

                    ' Returning inside the Using blocks still disposes the source image and
                    ' stream; only the copy survives.
                    Return dst
                End Using
            End Using

        Catch

            'Error
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' pin16_XX.png 等の決まった名前のファイルPath取得
    ''' </summary>
    ''' <param name="folderPath">ベースPath</param>
    ''' <param name="dirIndex">ベアリングID(0-15)</param>
    ''' <returns>ファイルPath</returns>
    Private Function GetPin16FilePath(folderPath As String, dirIndex As Integer) As String

        ' A blank folder yields Nothing, which then goes to the file check in GetBitmapFromFile.
        If String.IsNullOrWhiteSpace(folderPath) Then Return Nothing
        If dirIndex < 0 OrElse dirIndex > 15 Then Return IO.Path.Combine(folderPath, PIN16_FILE_NONE)

        ' Example: dirIndex 3 becomes "pin16_04.png" in folderPath; the invariant culture keeps
        ' the two-digit format independent of the machine's locale.
        Return IO.Path.Combine(folderPath, String.Format(Globalization.CultureInfo.InvariantCulture, PIN16_FILE_PATTERN, dirIndex + 1))

    End Function

    ''' <summary>
    ''' ビットマップディクショナリの破棄
    ''' </summary>
    ''' <param name="dict"></param>
    Private Sub DisposeBitmapDictionary(dict As Dictionary(Of String, Bitmap))

        If dict Is Nothing Then Exit Sub

        ' Every non-null bitmap is disposed before the dictionary is emptied, so no cached
        ' instance stays usable.
        For Each pair As KeyValuePair(Of String, Bitmap) In dict
            If pair.Value IsNot Nothing Then
                pair.Value.Dispose()
            End If
        Next

        dict.Clear()

    End Sub

    ''' <summary>
    ''' 新しいBigピンビットマップを生成するメソッド(縁取りコンパチ)
    ''' </summary>
    ''' <param name="diameter">ビットマップ直径</param>
    ''' <param name="lineWidth">線幅</param>
    ''' <param name="color">色</param>
    ''' <param name="headingDeg">向き(0-360°)</param>
    ''' <returns></returns>
    Private Function CreateBigPinBitmap(diameter As Integer, lineWidth As Single, color As Color, Optional headingDeg As Double = Double.NaN) As Bitmap

        ' Layout with diameter d: a circle on top, then a stem of 0.9·d, plus 2 px of margin at
        ' top and bottom, which gives 40×72 for d = 36.
        Dim stemLength As Integer = CInt(diameter * 0.9)
        Dim w As Integer = diameter + 4
        Dim h As Integer = diameter + stemLength + 4

        Dim bmp As New Bitmap(w, h, PixelFormat.Format32bppPArgb)
        Using g As Graphics = Graphics.FromImage(bmp)

            With g

                .SmoothingMode = SmoothingMode.AntiAlias
                .PixelOffsetMode = PixelOffsetMode.HighQuality
                .InterpolationMode = InterpolationMode.HighQualityBicubic
                .CompositingQuality = CompositingQuality.HighQuality

                ' Horizontal centre of the pin; 20 for the default 40 px width, with the circle
                ' spanning x 2–38 and y 2–38.
                Dim cx As Single = w / 2.0F
                Dim topY As Single = 2.0F
                Dim r As Single = diameter
                Dim half As Single = r / 2.0F

                Dim circleRect As New RectangleF(cx - half, topY, r, r)

                'fill(色付き)
                Using fillBrush As New SolidBrush(color)
                    .FillEllipse(fillBrush, circleRect)
                End Using

                'stroke(黒縁)
                Using pen As New Pen(Color.Black, lineWidth)
                    pen.LineJoin = LineJoin.Round
                    .DrawEllipse(pen, circleRect)
                End Using

                'stem: tipBottom(地面側の頂点)
                Dim tip As New PointF(cx, topY + diameter + stemLength)
                ' The triangle's base sits 2 px above the circle's bottom, so it overlaps the
                ' circle; for d = 36 the base spans x 8–32 at y 36, and the tip is at y 70.
                Dim leftBase As New PointF(cx - (diameter / 3.0F), topY + diameter - 2.0F)
                Dim rightBase As New PointF(cx + (diameter / 3.0F), topY + diameter - 2.0F)
                Dim stemPts() As PointF = {tip, leftBase, rightBase}

                'fill(色付き)
                Using fillbrush As New SolidBrush(color)
                    .FillPolygon(fillbrush, stemPts)
                End Using

                'stroke(黒縁)
                Using pen As New Pen(Color.Black, lineWidth)
                    pen.LineJoin = LineJoin.Round
                    .DrawPolygon(pen, stemPts)
                End Using

                '矢印
                If Double.IsNaN(headingDeg) = False Then

                    Dim fam As FontFamily = PickArrowFontFamily()   'フォントセット

                    Using gp As New GraphicsPath        '矢印をパスとして取得

                        Dim fontEm As Single = 100.0F   '大基準で取得してパスを作成

                        'パスとして文字列を追加
                        Dim sf As New StringFormat(StringFormat.GenericTypographic)
                        ' The glyph is built as an outline at a size of 100 so that scaling down
                        ' later keeps a smooth shape; its bounds are measured next.
                        gp.AddString("➜", fam, 0, fontEm, New Point(0, 0), sf)
                        sf.Dispose()

                        '文字コマンド全体のBounds取得
                        Dim b As RectangleF = gp.GetBounds()

                        '回転中心を(0,0)に持ってくる
                        Dim m As New System.Drawing.Drawing2D.Matrix()
                        ' Transforms are appended in order: move the glyph's centre to the origin,
                        ' rotate, scale, and move to the circle centre. Rotating by heading − 90
                        ' turns the east-pointing glyph so that heading 0 points up, and positive
                        ' headings turn clockwise on screen.
                        m.Translate(-(b.Left + b.Width / 2), -(b.Top + b.Height / 2), MatrixOrder.Append)

                        '東向き想定の矢印を北向きに
                        m.Rotate(CSng(headingDeg - 90.0), MatrixOrder.Append)

                        '指定領域内にフィットしてセンタリング(正円にフィット)
                        Dim maxW As Single = r * 0.7F
                        Dim maxH As Single = r * 0.7F
                        ' The scale fits the unrotated glyph bounds into a square of 70% of the
                        ' diameter (25.2 px for d = 36), keeping the aspect ratio by taking the
                        ' smaller factor.
                        Dim sx As Single = maxW / b.Width
                        Dim sy As Single = maxH / b.Height
                        Dim s As Single = Math.Min(sx, sy)
                        m.Scale(s, s, MatrixOrder.Append)
                        ' Places the arrow centre on the circle centre, which is (20, 20) for the
                        ' default pin.
                        m.Translate(cx, circleRect.Top + half, MatrixOrder.Append)

                        '行列をパスに適用
                        gp.Transform(m)
                        m.Dispose()

                        '枠
                        Using pen As New Pen(Color.Black, Math.Max(1.0F, lineWidth + 1.0F))
                            pen.LineJoin = LineJoin.Round
                            ' The outline is drawn before the white fill, so the fill covers the
                            ' inner half of the thicker black stroke and leaves a clean border.
                            .DrawPath(pen, gp)
                        End Using

                        '文字列
                        Using brush As New SolidBrush(Color.White)
                            .FillPath(brush, gp)
                        End Using

                    End Using

                End If

            End With

        End Using

        Return bmp

    End Function

    ''' <summary>
    ''' 候補から1つだけ汎用フォント取得
    ''' </summary>
    ''' <returns>汎用フォント</returns>
    Private Function PickArrowFontFamily() As FontFamily

        ' Tried in this order; the first family that can be created and can turn the arrow into a
        ' path is used.
        Dim candidates As String() = {
        "Segoe UI Symbol",
        "Noto Sans Symbols",
        "Noto Sans Symbols 2",
        "DejaVu Sans",
        "Arial Unicode MS"}

        For i As Integer = 0 To candidates.Length - 1

            Try

                ' The constructor throws for a family that is not installed, which sends control
                ' to Catch and on to the next candidate.
                Dim ff As New FontFamily(candidates(i))

                ' A throwaway 1×1 surface checks that the arrow can actually be added as a path
                ' with this family before it is accepted.
                Using bmpPick As New Bitmap(1, 1)
                    Using gPick As Graphics = Graphics.FromImage(bmpPick)
                        Using gpPick As New GraphicsPath
                            '矢印を描画
                            gpPick.AddString("➜", ff, 0, 20.0F, New Point(0, 0), StringFormat.GenericTypographic)
                        End Using
                    End Using
                End Using

                'ピック成功（代理等で文字化けする場合も含めて良しとする）
                Return ff

            Catch
                'ピック失敗→次へ
                Continue For
            End Try

        Next

        'フォールバック
        Return FontFamily.GenericSansSerif

    End Function


#End Region

End Module
