Imports System.Drawing.Drawing2D
Imports System.Globalization
Imports System.IO
Imports GMap.NET
Imports GMap.NET.WindowsForms
Imports GMap.NET.WindowsForms.Markers

''' <summary>
''' The only mutable state declared in this module is _hasGhost; ghost tracks live in
''' GhostManagerModule and HUD rows in Globals.GhostHudDataList.
''' </summary>
Public Module GhostMapModule
    '#######################################################################
    '## ゴースト関連定数定義
    '#######################################################################
    '--- ゴーストHUD用
    Public Const HUD_SIGN_YES As Boolean = True
    ''' <summary>
    ''' HUD_SIGN_YES and HUD_SIGN_NO name the two Boolean flags of FormatHudValue; HUD_SIGN_NO is
    ''' the default for both, so a plain unsigned number is produced unless a caller opts in.
    ''' </summary>
    Public Const HUD_SIGN_NO As Boolean = False
    ''' <summary>
    ''' Named values for the labelOnly argument of BuildGhostHudLines and BuildGhostHudLinesMulti:
    ''' True yields label rows padded with blanks, False yields rows with formatted values.
    ''' </summary>
    Public Const HUD_LABEL_ONLY As Boolean = True
    Public Const HUD_LABEL_DATA As Boolean = False

    '--- ゴーストデバッグ用
    Private Const GHOST_DEBUG_MARKER_PREFIX As String = "GSTDBG_"

    '--- ライン/ラベルルート/マーカーID
    Private Const GHOST_LINE_ROUTE_ID_START As String = "GST_LINE_START"
    ''' <summary>
    ''' Route IDs are stored in GMapRoute.Name and matched ordinally by RemoveGhostRouteById;
    ''' UpdateGhost also toggles any route whose Name equals a track's TrackId, so these IDs must
    ''' not coincide with a TrackId.
    ''' </summary>
    Private Const GHOST_LINE_ROUTE_ID_GOAL As String = "GST_LINE_GOAL"
    ''' <summary>
    ''' Marker IDs are stored as the String Tag of each endpoint marker; there are two per line
    ''' because DrawGhostLineWithMarkers places one marker at each end of the segment.
    ''' </summary>
    Private Const GHOST_LINE_MARKER_ID_START_A As String = "GST_MARK_START_A"
    Private Const GHOST_LINE_MARKER_ID_START_B As String = "GST_MARK_START_B"
    Private Const GHOST_LINE_MARKER_ID_GOAL_A As String = "GST_MARK_GOAL_A"
    Private Const GHOST_LINE_MARKER_ID_GOAL_B As String = "GST_MARK_GOAL_B"

    ''' <summary>
    ''' Coarse result shown to the user; ConvertGenerateGhostUiResult maps the detailed codes onto
    ''' it and BuildGenerateGhostUiMessage turns it into text.
    ''' </summary>
    Public Enum E_GENERATE_GHOST_UI_RESULT
        Ok = 0
        FileNotSelected
        GhostFileNotFound
        GhostFileLoadFailed
        BaseDataInvalid
        GhostDataInvalid
        RangeInvalid
        SettingInvalid
        GenerateFailed
    End Enum

    ''' <summary>
    ''' Internal failure reasons recorded by GenerateGhostBySetting and logged by name at ExitProc;
    ''' InvalidForm, InvalidListView and AddTrackFailed have no dedicated UI value and surface as
    ''' GenerateFailed.
    ''' </summary>
    Private Enum E_GENERATE_GHOST_DETAIL_RESULT
        Ok = 0
        InvalidForm
        InvalidListView
        EmptyFilePath
        GhostFileNotFound
        BaseRowsBuildFailed
        BaseRowsTooShort
        GhostRowsLoadFailed
        GhostRowsTooShort
        InvalidMode
        RangeResolveFailed
        HudStartDistanceFailed
        AddTrackFailed
    End Enum

    '======================================================================
    '= ゴースト有無
    '======================================================================
    Private _hasGhost As Boolean = False

    '----------------------------------------------------------------------
    ' 機能:ゴーストライン設定
    ' 引数:frm        - frmMap
    '     ovl        - マップオーバーレイ
    '     startLine  - スタートライン
    '     goalLine   - ゴールライン
    '     startPinPath - スタートライン用PNG
    '     goalPinPath  - ゴールライン用PNG
    ' 戻値:なし
    '----------------------------------------------------------------------
    Public Sub ApplyGhostLines( _
                            ByVal frm As frmMap, _
                            ByVal ovl As GMapOverlay, _
                            ByVal startLine As GhostManagerModule.T_GHOST_LINE, _
                            ByVal goalLine As GhostManagerModule.T_GHOST_LINE, _
                            ByVal startPinPath As String, _
                            ByVal goalPinPath As String _
                        )
        ' Each line is either applied or cleared, so after the call the form's stored start and
        ' goal lines reflect exactly these two arguments; the panel colors are refreshed once,
        ' after both.
        If frm Is Nothing Then Exit Sub

        '--- Start
        If startLine.IsValid Then
            frm.ApplyGhostStartLine(startLine)
        Else
            frm.ClearGhostStartLine()
        End If

        '--- Goal
        If goalLine.IsValid Then
            frm.ApplyGhostGoalLine(goalLine)
        Else
            frm.ClearGhostGoalLine()
        End If

        '--- ライン設定表示パネル色更新
        UpdateGhostLinePanelBackColor(frm)

    End Sub

    '----------------------------------------------------------------------
    ' 機能:ゴーストラインのスタート設定
    ' 引数:frm          - frmMap
    '     lat1/ lon1   - 進捗マーカ座標
    '     lat2 / lon2  - ライン第2座標
    ' 戻値:スタートライン設定が有効なライン情報として設定されればTrue
    '----------------------------------------------------------------------
    Public Function SetGhostStartLine _
                            ( _
                            ByVal frm As frmMap, _
                            ByVal lat1 As Double, _
                            ByVal lon1 As Double, _
                            ByVal lat2 As Double, _
                            ByVal lon2 As Double _
                        ) As Boolean
        ' Both line setters share one flow: validate the coordinates into a line, hand it to the
        ' form, refresh the panel colors, and return what the form reported.
        If frm Is Nothing Then Return False

        ' BuildGhostLine rejects NaN or infinite coordinates; in that case False is returned
        ' before the form or panels are touched, so a previously stored start line stays in place.
        Dim line As GhostManagerModule.T_GHOST_LINE = BuildGhostLine(lat1, lon1, lat2, lon2)
        If Not line.IsValid Then Return False

        ' The panel refresh runs even when the form declines the line, because it reads
        ' frm.GhostStartLine back rather than relying on applied.
        Dim applied As Boolean = frm.ApplyGhostStartLine(line)
        UpdateGhostLinePanelBackColor(frm)

        Return applied

    End Function

    '----------------------------------------------------------------------
    ' 機能:ゴーストライン設定中の表示更新（背景色変更など）
    '----------------------------------------------------------------------
    Public Sub UpdateGhostLinePanelBackColor(frm As frmMap)

        If frm Is Nothing Then Exit Sub

        ' Colors come from the lines currently stored on the form, not from arguments: green marks
        ' a valid start line, red a valid goal line, and Transparent means the line is unset.
        UpdateGhostLinePanelBackColorOne(frm, "pnlGhostStart", frm.GhostStartLine.IsValid, Color.Green)
        UpdateGhostLinePanelBackColorOne(frm, "pnlGhostGoal", frm.GhostGoalLine.IsValid, Color.Red)

    End Sub

    ''' <summary>
    ''' Looks the panel up by name and recolors the first match; a missing panel, a blank name or a
    ''' Nothing form ends quietly without error.
    ''' </summary>
    Private Sub UpdateGhostLinePanelBackColorOne( _
        frm As frmMap, _
        panelName As String, _
        hasLine As Boolean, _
        activeColor As Color)

        If frm Is Nothing Then Exit Sub
        If String.IsNullOrWhiteSpace(panelName) Then Exit Sub

        ' Controls.Find with searchAllChildren True descends into nested containers, so the panel
        ' may sit anywhere on the form.
        Dim ctrls As Control() = frm.Controls.Find(panelName, True)
        If ctrls Is Nothing Then Exit Sub
        If ctrls.Length <= 0 Then Exit Sub

        Dim pnl As Control = ctrls(0)
        If pnl Is Nothing Then Exit Sub

        Dim newColor As Color
        If hasLine Then
            newColor = activeColor
        Else
            newColor = Color.Transparent
        End If

        ' Assigning only when the color differs keeps repeated refreshes, one per line update,
        ' from reassigning the same value.
        If pnl.BackColor = newColor Then Exit Sub
        pnl.BackColor = newColor

    End Sub

    '----------------------------------------------------------------------
    ' 機能:ゴーストラインのゴール設定
    ' 引数:frm          - frmMap
    '     lat1 / lon1   - 進捗マーカ座標
    '     lat2 / lon2  - ライン第2座標
    ' 戻値:ゴールライン設定が有効なライン情報として設定されればTrue
    '----------------------------------------------------------------------
    Public Function SetGhostGoalLine _
                            ( _
                            ByVal frm As frmMap, _
                            ByVal lat1 As Double, _
                            ByVal lon1 As Double, _
                            ByVal lat2 As Double, _
                            ByVal lon2 As Double _
                        ) As Boolean
        ' Mirror of SetGhostStartLine for the goal line; invalid coordinates return False without
        ' changing the stored goal line or the panels.
        If frm Is Nothing Then Return False

        Dim line As GhostManagerModule.T_GHOST_LINE = BuildGhostLine(lat1, lon1, lat2, lon2)
        If Not line.IsValid Then Return False

        Dim applied As Boolean = frm.ApplyGhostGoalLine(line)
        UpdateGhostLinePanelBackColor(frm)

        Return applied

    End Function

    ''' <summary>
    ''' ラインを作成し、戻す
    ''' </summary>
    Private Function BuildGhostLine _
                            ( _
                            ByVal lat1 As Double, _
                            ByVal lon1 As Double, _
                            ByVal lat2 As Double, _
                            ByVal lon2 As Double _
                        ) As GhostManagerModule.T_GHOST_LINE

        ' Assigning Nothing to a structure variable gives its default value, so an early return
        ' carries IsValid False and zero coordinates.
        Dim line As GhostManagerModule.T_GHOST_LINE = Nothing
        line.IsValid = False

        ' Any NaN or infinite coordinate invalidates the line. No geographic range is checked and
        ' a zero-length segment is accepted, so lat1 = lat2 with lon1 = lon2 still gives IsValid
        ' True.
        If Double.IsNaN(lat1) Then Return line
        If Double.IsNaN(lon1) Then Return line
        If Double.IsNaN(lat2) Then Return line
        If Double.IsNaN(lon2) Then Return line
        If Double.IsInfinity(lat1) Then Return line
        If Double.IsInfinity(lon1) Then Return line
        If Double.IsInfinity(lat2) Then Return line
        If Double.IsInfinity(lon2) Then Return line

        ' IsValid is set only after every finiteness check passed; callers rely on this flag alone
        ' to decide whether to draw, store or export the line.
        line.IsValid = True
        line.Lat1 = lat1
        line.Lon1 = lon1
        line.Lat2 = lat2
        line.Lon2 = lon2
        Return line

    End Function

    ''' <summary>
    ''' 現行のゴーストラインをMAPに再描画する。
    ''' </summary>
    Public Sub RefreshGhostLineDisplay( _
                                    ByVal ovl As GMapOverlay, _
                                    ByVal startLine As GhostManagerModule.T_GHOST_LINE, _
                                    ByVal goalLine As GhostManagerModule.T_GHOST_LINE, _
                                    ByVal startPinPath As string, _
                                    ByVal goalPinPath As String _
                                )

        ' Without an overlay nothing is cleared or drawn.
        If ovl Is Nothing Then Exit Sub

        '--- 既存のゴーストラインを非表示にする
        ClearGhostLineDisplay(ovl)

        '--- ゴーストラインを表示する (スタート位置)
        If startLine.IsValid Then
            ' Clearing both lines first means a line that has become invalid simply disappears
            ' instead of keeping its old drawing; the start segment is drawn in LimeGreen with its
            ' pin image.
            DrawGhostLineWithMarkers( _
                                ovl, _
                                startLine, _
                                GHOST_LINE_ROUTE_ID_START, _
                                GHOST_LINE_MARKER_ID_START_A, _
                                GHOST_LINE_MARKER_ID_START_B, _
                                startPinPath, _
                                Color.LimeGreen _
                            )
        End If

        '--- ゴーストラインを表示する (ゴール位置)
        If goalLine.IsValid Then
            ' The goal segment uses its own route and marker IDs and Red, so drawing one line
            ' never replaces the other.
            DrawGhostLineWithMarkers( _
                                ovl, _
                                goalLine, _
                                GHOST_LINE_ROUTE_ID_GOAL, _
                                GHOST_LINE_MARKER_ID_GOAL_A, _
                                GHOST_LINE_MARKER_ID_GOAL_B, _
                                goalPinPath, _
                                Color.Red _
                            )
        End If

    End Sub

    ''' <summary>
    ''' ゴーストラインを非表示にする
    ''' </summary>
    Public Sub ClearGhostLineDisplay(ByVal ovl As GMapOverlay)

        ' Removes only routes and markers carrying this module's six fixed IDs; ghost tracks,
        ' cursors and other items on the same overlay are left alone.
        If ovl Is Nothing Then Exit Sub

        RemoveGhostRouteById(ovl, GHOST_LINE_ROUTE_ID_START)
        RemoveGhostRouteById(ovl, GHOST_LINE_ROUTE_ID_GOAL)
        RemoveGhostMarkerById(ovl, GHOST_LINE_MARKER_ID_START_A)
        RemoveGhostMarkerById(ovl, GHOST_LINE_MARKER_ID_START_B)
        RemoveGhostMarkerById(ovl, GHOST_LINE_MARKER_ID_GOAL_A)
        RemoveGhostMarkerById(ovl, GHOST_LINE_MARKER_ID_GOAL_B)

    End Sub

    ''' <summary>
    ''' ラインルート、マーカーを追加する
    ''' </summary>
    Private Sub DrawGhostLineWithMarkers(
                                    ByVal ovl As GMapOverlay, _
                                    ByVal line As GhostManagerModule.T_GHOST_LINE, _
                                    ByVal routeId As String, _
                                    ByVal markerIdA As String, _
                                    ByVal markerIdB As String, _
                                    ByVal pinPath As String, _
                                    ByVal lineColor As Color _
                        )

        ' A valid line yields one route, one pin bitmap and two markers; an invalid line adds
        ' nothing.
        If ovl Is Nothing Then Exit Sub
        If line.IsValid = False Then Exit Sub

        '------------------------
        '--- ルート作成
        '------------------------
        Dim pts As New List(Of PointLatLng)
        ' PointLatLng takes latitude first, so the segment runs from (Lat1, Lon1) to (Lat2, Lon2)
        ' exactly as stored in the line.
        pts.Add(New PointLatLng(line.Lat1, line.Lon1))
        pts.Add(New PointLatLng(line.Lat2, line.Lon2))

        AddOrReplaceGhostRoute(ovl, pts, routeId, lineColor)

        '------------------------
        '--- マーカー作成
        '------------------------
        '--- ピン画像
        Dim pinBmp As Bitmap = LoadGhostLineMarkerBitmap(pinPath, lineColor)
        '--- マーカーを追加
        AddOrReplaceGhostMarker(ovl, line.Lat1, line.Lon1, markerIdA, pinBmp)
        ' Both endpoint markers receive the same Bitmap instance, loaded once per call by
        ' LoadGhostLineMarkerBitmap.
        AddOrReplaceGhostMarker(ovl, line.Lat2, line.Lon2, markerIdB, pinBmp)

    End Sub

    ''' <summary>
    ''' ゴーストラインのUI座標（ライン）を追加・差し替えする
    ''' </summary>
    Private Sub AddOrReplaceGhostRoute( _
                                    ByVal ovl As GMapOverlay, _
                                    ByVal pts As List(Of PointLatLng), _
                                    ByVal routeId As String, _
                                    ByVal lineColor As Color _
                                )

        ' Fewer than two points cannot form a segment, so the overlay is left unchanged.
        If ovl Is Nothing Then Exit Sub
        If pts Is Nothing Then Exit Sub
        If pts.Count < 2 Then Exit Sub

        ' Removing by name first keeps exactly one route per ID, even when this runs repeatedly
        ' for the same line.
        RemoveGhostRouteById(ovl, routeId)

        Dim r As New GMapRoute(pts, routeId)
        ' A fixed 2-pixel pen in the line's color; the same color is used for the fallback pin.
        r.Stroke = New Pen(lineColor, 2)
        r.IsVisible = True
        ovl.Routes.Add(r)

    End Sub

    ''' <summary>
    ''' ゴーストラインのUI座標（マーカー）を追加・差し替えする
    ''' </summary>
    Private Sub AddOrReplaceGhostMarker( _
                                    ByVal ovl As GMapOverlay, _
                                    ByVal lat As Double, _
                                    ByVal lon As Double, _
                                    ByVal markerId As String, _
                                    ByVal bmp As Bitmap _
                                )

        ' A Nothing bitmap skips the marker entirely, leaving any existing marker with this ID in
        ' place because removal has not run yet.
        If ovl Is Nothing Then Exit Sub
        If bmp Is Nothing Then Exit Sub

        RemoveGhostMarkerById(ovl, markerId)

        ' GMarkerGoogle is given a custom bitmap instead of one of its built-in marker images.
        Dim m As New GMarkerGoogle(New PointLatLng(lat, lon), bmp)
        ' The ID goes in Tag as a plain String, which is what RemoveGhostMarkerById compares
        ' against.
        m.Tag = markerId
        m.IsVisible = True
        ovl.Markers.Add(m)

    End Sub

    ''' <summary>
    ''' 指定ルートIDを都度使用するゴーストラインのルートを消去する
    ''' </summary>
    Private Sub RemoveGhostRouteById( _
                                    ByVal ovl As GMapOverlay, _
                                    ByVal routeId As String _
                                )

        If ovl Is Nothing Then Exit Sub

        '--- ルートIDは `ovl.Routes[i].Name` に保存されているので逆引きする
        For i As Integer = ovl.Routes.Count - 1 To 0 Step -1
            ' Iterating from the end lets RemoveAt delete entries without shifting the ones not
            ' yet visited, and every route with the name is removed, not only the first.
            If ovl.Routes(i) Is Nothing Then Continue For
            ' Ordinal comparison makes IDs case-sensitive: "gst_line_start" would not match.
            If String.Equals(ovl.Routes(i).Name, routeId, StringComparison.Ordinal) Then
                ovl.Routes.RemoveAt(i)
            End If
        Next

    End Sub

    ''' <summary>
    ''' 指定マーカーIDを都度使用するマーカーを消去する
    ''' </summary>
    Private Sub RemoveGhostMarkerById( _
                                    ByVal ovl As GMapOverlay, _
                                    ByVal markerId As String _
                                )

        If ovl Is Nothing Then Exit Sub

        '--- 逆引きする
        For i As Integer = ovl.Markers.Count - 1 To 0 Step -1
            If ovl.Markers(i) Is Nothing Then Continue For
            ' TryCast yields Nothing for markers whose Tag is not a String, such as T_MARKER_META
            ' tags, so those never equal the non-empty IDs passed in by this module.
            If String.Equals(TryCast(ovl.Markers(i).Tag, String), markerId, StringComparison.Ordinal) Then
                ' The marker leaves the collection before it is disposed, so the overlay never
                ' holds a disposed marker.
                Dim oldMarker As GMapMarker = ovl.Markers(i)
                ovl.Markers.RemoveAt(i)
                oldMarker.Dispose()
            End If
        Next

    End Sub

    ''' <summary>
    ''' ゴーストライン用のマーカー画像を取得する
    ''' </summary>
    Private Function LoadGhostLineMarkerBitmap( _
                                    ByVal pinPath As String, _
                                    ByVal fallbackColor As Color _
                                ) As Bitmap

        Dim bmp As Bitmap = Nothing

        '--- 画像ファイルから作成するパターン
        If pinPath <> "" AndAlso File.Exists(pinPath) Then
            ' Image.FromFile keeps the file open while the Image lives; copying into a new Bitmap
            ' and disposing the source releases the file while markers use the copy. A file that
            ' exists but cannot be decoded raises an exception here, which this method does not
            ' catch.
            Using img As Image = Image.FromFile(pinPath)
                bmp = New Bitmap(img)
            End Using
        End If

        '--- ファイルが存在しない場合のパターン
        If bmp Is Nothing Then
            ' An empty path or a missing file falls back to a drawn circle in the line's color, so
            ' a marker always gets an image.
            Return BuildFallbackGhostLineMarkerBitmap(fallbackColor)
        End If

        Return bmp

    End Function

    ''' <summary>
    ''' ゴーストライン用のマーカー画像を作成する
    ''' </summary>
    Private Function BuildFallbackGhostLineMarkerBitmap(fillColor As Color) As Bitmap

        ' A 14x14 premultiplied-ARGB canvas cleared to transparent, so only the circle shows on
        ' the map.
        Dim bmp As New Bitmap(14, 14, Imaging.PixelFormat.Format32bppPArgb)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.Clear(Color.Transparent)

            Using brush As New SolidBrush(fillColor)
                ' The 12-pixel circle starts at (1,1), leaving a one-pixel margin so the
                ' antialiased edge and the white outline drawn next are not clipped.
                g.FillEllipse(brush, 1, 1, 12, 12)
            End Using

            Using pen As New Pen(Color.White, 1)
                g.DrawEllipse(pen, 1, 1, 12, 12)
            End Using
        End Using

        Return bmp

    End Function

    '----------------------------------------------------------------------
    ' 機能:ゴースト有無判定
    ' 引数:なし
    ' 戻値:ゴーストあればTrue
    '----------------------------------------------------------------------
    Public Function HasGhost() As Boolean
        ' True from the first successful GenerateGhostBySetting until ClearGhost; a later failed
        ' generation does not reset it.
        Return _hasGhost
    End Function

    ''' <summary>
    ''' 詳細な生成結果を操作案内用の結果へ変換する。
    ''' </summary>
    Private Function ConvertGenerateGhostUiResult(
                        detail As E_GENERATE_GHOST_DETAIL_RESULT
                    ) As E_GENERATE_GHOST_UI_RESULT

        ' Many-to-one mapping: both base-row failures become BaseDataInvalid, mode and
        ' HUD-distance failures become SettingInvalid, and codes without a case fall to
        ' GenerateFailed.
        Select Case detail
            Case E_GENERATE_GHOST_DETAIL_RESULT.Ok
                Return E_GENERATE_GHOST_UI_RESULT.Ok

            Case E_GENERATE_GHOST_DETAIL_RESULT.EmptyFilePath
                Return E_GENERATE_GHOST_UI_RESULT.FileNotSelected

            Case E_GENERATE_GHOST_DETAIL_RESULT.GhostFileNotFound
                Return E_GENERATE_GHOST_UI_RESULT.GhostFileNotFound

            Case E_GENERATE_GHOST_DETAIL_RESULT.GhostRowsLoadFailed
                Return E_GENERATE_GHOST_UI_RESULT.GhostFileLoadFailed

            Case E_GENERATE_GHOST_DETAIL_RESULT.BaseRowsBuildFailed, E_GENERATE_GHOST_DETAIL_RESULT.BaseRowsTooShort
                Return E_GENERATE_GHOST_UI_RESULT.BaseDataInvalid

            Case E_GENERATE_GHOST_DETAIL_RESULT.GhostRowsTooShort
                Return E_GENERATE_GHOST_UI_RESULT.GhostDataInvalid

            Case E_GENERATE_GHOST_DETAIL_RESULT.RangeResolveFailed
                Return E_GENERATE_GHOST_UI_RESULT.RangeInvalid

            Case E_GENERATE_GHOST_DETAIL_RESULT.InvalidMode, E_GENERATE_GHOST_DETAIL_RESULT.HudStartDistanceFailed
                Return E_GENERATE_GHOST_UI_RESULT.SettingInvalid

            Case Else
                Return E_GENERATE_GHOST_UI_RESULT.GenerateFailed
        End Select

    End Function

    ''' <summary>
    ''' ゴースト生成結果に対応する案内文を返す。
    ''' </summary>
    Public Function BuildGenerateGhostUiMessage(
                        result As E_GENERATE_GHOST_UI_RESULT
                    ) As String

        ' Ok returns an empty message; every other result returns one sentence, and Case Else
        ' covers GenerateFailed and any value without its own case.
        Select Case result
            Case E_GENERATE_GHOST_UI_RESULT.Ok
                Return ""

            Case E_GENERATE_GHOST_UI_RESULT.FileNotSelected
                Return "Ghost file is not selected."

            Case E_GENERATE_GHOST_UI_RESULT.GhostFileNotFound
                Return "Ghost file was not found. Check the file path."

            Case E_GENERATE_GHOST_UI_RESULT.GhostFileLoadFailed
                Return "Could not load the ghost file. Check the file format."

            Case E_GENERATE_GHOST_UI_RESULT.BaseDataInvalid
                Return "Base data is missing or too short."

            Case E_GENERATE_GHOST_UI_RESULT.GhostDataInvalid
                Return "Ghost data is missing or too short."

            Case E_GENERATE_GHOST_UI_RESULT.RangeInvalid
                Return "Could not determine the ghost range. Check the start and goal settings."

            Case E_GENERATE_GHOST_UI_RESULT.SettingInvalid
                Return "Ghost settings are invalid."

            Case Else
                Return "Failed to generate ghost."
        End Select

    End Function

    ''' <summary>
    ''' ゴーストデータ生成
    ''' </summary>
    Public Function GenerateGhost(ByVal frm As frmMap, ByVal lvw As ListView, ByVal gFile As String, ByVal pinDir As String, Optional ByVal useInterpolatedCrossDist As Boolean = False) As E_GENERATE_GHOST_UI_RESULT

        ' A missing form cannot supply settings, so GenerateFailed is returned directly instead of
        ' through the detailed result path.
        If frm Is Nothing Then
            Return E_GENERATE_GHOST_UI_RESULT.GenerateFailed
        End If

        ' Nearest is the default start mode; the chkGhostRaw checkbox switches to RawStart.
        Dim startMode As GhostManagerModule.E_GHOST_START_MODE = GhostManagerModule.E_GHOST_START_MODE.Nearest
        If frm.chkGhostRaw.Checked = True Then
            startMode = GhostManagerModule.E_GHOST_START_MODE.RawStart
        End If

        ' Settings come from form controls: tbrGhostPin.Value becomes the cursor opacity,
        ' chkGhostTrack controls the track route, the cursor point is always shown, the form's
        ' ghostOverlay is the target, and index 0 makes this ghost write its range to the start
        ' and goal fields on success.
        Return GenerateGhostBySetting( _
            frm, _
            lvw, _
            gFile, _
            pinDir, _
            useInterpolatedCrossDist, _
            startMode, _
            frm.tbrGhostPin.Value, _
            frm.chkGhostTrack.Checked, _
            True, _
            frm.ghostOverlay, _
            0 _
        )

    End Function

    ''' <summary>
    ''' 設定値を優先してゴースト軌跡を1本生成する。
    ''' </summary>
    Public Function GenerateGhostBySetting( _
        ByVal frm As frmMap, _
        ByVal lvw As ListView, _
        ByVal gFile As String, _
        ByVal pinDir As String, _
        ByVal useInterpolatedCrossDist As Boolean, _
        ByVal startMode As GhostManagerModule.E_GHOST_START_MODE, _
        ByVal cursorOpacity As Integer, _
        ByVal showGhostTrack As Boolean, _
        ByVal showGhostPoint As Boolean, _
        ByVal ovl As GMapOverlay, _
        ByVal ghostIndex As Integer _
    ) As E_GENERATE_GHOST_UI_RESULT
        ' result stays GenerateFailed until the end of the success path; detailResult Ok doubles
        ' as the sign that no failure was recorded, and every failure sets it and jumps to
        ' ExitProc.
        Dim result As E_GENERATE_GHOST_UI_RESULT = E_GENERATE_GHOST_UI_RESULT.GenerateFailed
        Dim detailResult As E_GENERATE_GHOST_DETAIL_RESULT = E_GENERATE_GHOST_DETAIL_RESULT.Ok

        If frm Is Nothing Then
            detailResult = E_GENERATE_GHOST_DETAIL_RESULT.InvalidForm
            GoTo ExitProc
        End If
        If lvw Is Nothing Then
            detailResult = E_GENERATE_GHOST_DETAIL_RESULT.InvalidListView
            GoTo ExitProc
        End If

        ' Logged before the file checks; an empty path simply logs an empty file name.
        CM.DebOut($"[GST][STA][Index:{ghostIndex}][File={Path.GetFileName(gFile)}]", CM.LVL_DEBUG)

        '--- ゴーストファイルチェック
        If gFile = "" Then
            ' VB string comparison treats Nothing as equal to "", so both an empty and a Nothing
            ' path end here as EmptyFilePath.
            detailResult = E_GENERATE_GHOST_DETAIL_RESULT.EmptyFilePath
            CM.DebOut($"[GST][NG ][Index:{ghostIndex}][Reason=File]", CM.LVL_DEBUG)
            GoTo ExitProc
        End If

        ' Only existence is checked here; whether the file parses is decided by
        ' LoadTrackRowsForGhost below.
        If File.Exists(gFile) = False Then
            detailResult = E_GENERATE_GHOST_DETAIL_RESULT.GhostFileNotFound
            CM.DebOut($"[GST][NG ][Index:{ghostIndex}][Reason=FileNotFound][File:{gFile}]", CM.LVL_DEBUG)
            GoTo ExitProc
        End If

        '--- 基準点のベース配列(frm.MainForm.lvwGpx の tag)を作成する
        Dim baseRows As List(Of frmMain.T_GPX_LISTITEM) = BuildBaseRows(lvw)
        ' BuildBaseRows returns an empty list rather than Nothing for a Nothing ListView, so an
        ' empty base is caught by the count check below.
        If baseRows Is Nothing Then
            detailResult = E_GENERATE_GHOST_DETAIL_RESULT.BaseRowsBuildFailed
            CM.DebOut($"[GST][NG ][Index:{ghostIndex}][Reason=BaseRows]", CM.LVL_DEBUG)
            GoTo ExitProc
        End If
        ' At least two base rows are required, since a valid range needs a start index strictly
        ' below its end index.
        If baseRows.Count < 2 Then
            detailResult = E_GENERATE_GHOST_DETAIL_RESULT.BaseRowsTooShort
            CM.DebOut($"[GST][NG ][Index:{ghostIndex}][Reason=BaseRows]", CM.LVL_DEBUG)
            GoTo ExitProc
        End If

        '--- ゴーストファイル読み込み
        Dim ghostRows As List(Of frmMain.T_GPX_LISTITEM) = _
            GpxFileIO.LoadTrackRowsForGhost(gFile, -1)

        ' Nothing from the loader is reported as GhostFileLoadFailed; a readable file with fewer
        ' than two points is reported separately as GhostRowsTooShort.
        If ghostRows Is Nothing Then
            detailResult = E_GENERATE_GHOST_DETAIL_RESULT.GhostRowsLoadFailed
            CM.DebOut($"[GST][NG ][Index:{ghostIndex}][Reason=GhostRows]", CM.LVL_DEBUG)
            GoTo ExitProc
        End If
        If ghostRows.Count < 2 Then
            detailResult = E_GENERATE_GHOST_DETAIL_RESULT.GhostRowsTooShort
            CM.DebOut($"[GST][NG ][Index:{ghostIndex}][Reason=GhostRows]", CM.LVL_DEBUG)
            GoTo ExitProc
        End If

        '--- 開始位置、ゴール位置を探す
        '      ・ライン未設定であれば ゴーストデータを最初から最後まで算出する
        '      ・ライン設定時はラインを元に基準・ゴーストの範囲を算出する
        Dim rng As GhostManagerModule.T_GHOST_RANGE = Nothing
        ' l1 is filled only in ONE mode when both lines are valid; in every other case it keeps
        ' its default with IsValid False, and it is reused below as the HUD reference line.
        Dim l1 As GhostManagerModule.T_GHOST_LINE = Nothing
        ' The line mode is decided by GhostManagerModule from the form's state; an unrecognised
        ' value ends with InvalidMode.
        Dim lineMode As Integer = GhostManagerModule.GetGhostLineMode(frm)

        Select Case lineMode
            Case GhostManagerModule.GHOST_LINE_MODE_NONE
                CM.DebOut($"[GST][MOD][Index:{ghostIndex}][Mode=NONE]", CM.LVL_DEBUG)
                ' NONE mode: no lines are set, so the range is resolved from the two row lists
                ' alone.
                rng = GhostManagerModule.ResolveGhostRangeNoLine( _
                    baseRows, _
                    ghostRows _
                )

            Case GhostManagerModule.GHOST_LINE_MODE_ONE
                CM.DebOut($"[GST][MOD][Index:{ghostIndex}][Mode=ONE]", CM.LVL_DEBUG)
                ' In ONE mode with both lines valid, GetActiveGhostLine picks the single line to
                ' use; otherwise the range is resolved from both stored lines exactly as in TWO
                ' mode, with the same 3.0 argument.
                If frm.GhostStartLine.IsValid AndAlso frm.GhostGoalLine.IsValid Then
                    l1 = GhostManagerModule.GetActiveGhostLine(frm)
                    rng = GhostManagerModule.ResolveGhostRangeOneLine( _
                        baseRows, _
                        ghostRows, _
                        l1 _
                    )
                Else
                    rng = GhostManagerModule.ResolveGhostRangeByLine( _
                        baseRows, _
                        ghostRows, _
                        frm.GhostStartLine, _
                        frm.GhostGoalLine, _
                        3.0 _
                    )
                End If

            Case GhostManagerModule.GHOST_LINE_MODE_TWO
                '--- ラインによる解析（基準範囲の設定）
                CM.DebOut($"[GST][MOD][Index:{ghostIndex}][Mode=TWO]", CM.LVL_DEBUG)
                ' TWO mode resolves base and ghost ranges from the stored start and goal lines.
                rng = GhostManagerModule.ResolveGhostRangeByLine( _
                    baseRows, _
                    ghostRows, _
                    frm.GhostStartLine, _
                    frm.GhostGoalLine, _
                    3.0 _
                )

            Case Else
                detailResult = E_GENERATE_GHOST_DETAIL_RESULT.InvalidMode
                CM.DebOut($"[GST][NG ][Index:{ghostIndex}][Reason=Mode]", CM.LVL_DEBUG)
                GoTo ExitProc
        End Select
        ' Every branch that reaches here assigned rng, so the logged indices are the resolver's
        ' output even when the range is about to be rejected.
        CM.DebOut($"[GST][RNG][Index:{ghostIndex}][Base={rng.BaseStartIndex}-{rng.BaseEndIndex}][Ghost={rng.GhostStartIndex}-{rng.GhostEndIndex}][Valid={rng.IsValid}]", CM.LVL_DEBUG)

        '--- 範囲チェック
        '---    ・base Start<end
        '---    ・ghost Start<end
        If Not rng.IsValid Then
            ' The resolver's own IsValid flag is checked first; the two ordering checks below also
            ' reject ranges it accepted but that are empty or reversed.
            detailResult = E_GENERATE_GHOST_DETAIL_RESULT.RangeResolveFailed
            CM.DebOut($"[GST][NG ][Index:{ghostIndex}][Reason=Range]", CM.LVL_DEBUG)
            GoTo ExitProc
        End If
        ' Start must be strictly before end: BaseStartIndex 40 with BaseEndIndex 40 covers a
        ' single point and fails as RangeResolveFailed.
        If rng.BaseStartIndex >= rng.BaseEndIndex Then
            detailResult = E_GENERATE_GHOST_DETAIL_RESULT.RangeResolveFailed
            CM.DebOut($"[GST][NG ][Index:{ghostIndex}][Reason=Range]", CM.LVL_DEBUG)
            GoTo ExitProc
        End If
        ' Same rule for the ghost rows, checked independently of the base range.
        If rng.GhostStartIndex >= rng.GhostEndIndex Then
            detailResult = E_GENERATE_GHOST_DETAIL_RESULT.RangeResolveFailed
            CM.DebOut($"[GST][NG ][Index:{ghostIndex}][Reason=Range]", CM.LVL_DEBUG)
            GoTo ExitProc
        End If

        '--- ベース/ゴーストの開始距離を求める
        ' ※ゴーストHUD用
        Dim modeLine As GhostManagerModule.T_GHOST_LINE = Nothing
        ' Reference line for the start distances: none in NONE mode, l1 in ONE mode (still invalid
        ' when the two-line fallback was taken), the start line in TWO mode.
        modeLine.IsValid = False

        Select Case lineMode
            Case GhostManagerModule.GHOST_LINE_MODE_ONE
                modeLine = l1
            Case GhostManagerModule.GHOST_LINE_MODE_TWO
                modeLine = frm.GhostStartLine
        End Select

        ' These receive the base and ghost distances at the range start and are passed on to
        ' AddGhostTrackBySetting; UpdateGhostHudData later subtracts tr.BaseStartDistance and
        ' tr.GhostStartDistance from row distances.
        Dim baseStartDistance As Double
        Dim ghostStartDistance As Double

        ' useInterpolatedCrossDist is passed straight through; a False return becomes
        ' HudStartDistanceFailed, which the UI reports as a settings problem.
        If Not GhostManagerModule.ResolveGhostHudStartDistances( _
            baseRows, _
            ghostRows, _
            rng, _
            modeLine, _
            useInterpolatedCrossDist, _
            baseStartDistance, _
            ghostStartDistance _
        ) Then
            detailResult = E_GENERATE_GHOST_DETAIL_RESULT.HudStartDistanceFailed
            CM.DebOut($"[GST][NG ][Index:{ghostIndex}][Reason=HudDist]", CM.LVL_DEBUG)
            GoTo ExitProc
        End If

        '--- ゴーストレコード作成
        '     ライン方式の場合はラインを元に基準時刻の始点/終点に該当するゴースト用の終点の時刻を求める

        Dim useBaseline As Boolean = (lineMode <> GhostManagerModule.GHOST_LINE_MODE_NONE)

        ' The track name is the file name without extension, so "lap1.gpx" becomes "lap1", the
        ' name shown in the HUD; useBaseline is True whenever a line mode other than NONE is
        ' active.
        If Not GhostManagerModule.AddGhostTrackBySetting( _
            Path.GetFileNameWithoutExtension(gFile), _
            pinDir, _
            baseRows, _
            ghostRows, _
            rng, _
            useBaseline, _
            baseStartDistance, _
            ghostStartDistance, _
            startMode, _
            ovl, _
            ghostIndex, _
            gFile, _
            cursorOpacity, _
            showGhostTrack, _
            showGhostPoint _
        ) Then
            detailResult = E_GENERATE_GHOST_DETAIL_RESULT.AddTrackFailed
            CM.DebOut($"[GST][NG ][Index:{ghostIndex}][Reason=AddTrack]", CM.LVL_DEBUG)
            GoTo ExitProc
        End If

        '--- 基準開始/ゴール開始位置
        If ghostIndex = 0 Then
            ' Only ghost index 0 writes its base range to nudGhostStart and nudGhostGoal, so
            ' generating further ghosts does not overwrite the fields.
            ApplyGhostRangeToUi(frm, rng)
        End If

        CM.DebOut($"[GST][END][Index:{ghostIndex}][Result=OK]", CM.LVL_DEBUG)
        ' The flag is set only after the track was added; earlier failures leave it at its
        ' previous value.
        _hasGhost = True
        result = E_GENERATE_GHOST_UI_RESULT.Ok

ExitProc:
        ' Every path reaches ExitProc; a recorded failure is converted to its UI result and logged
        ' with both names, while the success path has already set result to Ok.
        If detailResult <> E_GENERATE_GHOST_DETAIL_RESULT.Ok Then
            result = ConvertGenerateGhostUiResult(detailResult)
            CM.DebOut($"[GST][END][Index:{ghostIndex}][Result={detailResult.ToString}][Ui={result.ToString}]", CM.LVL_DEBUG)
        End If
        Return result
    End Function

    '----------------------------------------------------------------------
    ' 機能:ゴースト位置再表示
    ' 引数:frm           - frmMap
    '     index         - 位置インデックス
    '     ovl           - マップオーバーレイ
    ' 戻値:なし
    '----------------------------------------------------------------------
    Public Sub UpdateGhost _
                                (
                                    ByVal frm As frmMap, _
                                    ByVal index As Integer, _
                                    ByVal ovl As GMap.NET.WindowsForms.GMapOverlay, _
                                    ByVal tomei As Integer, _
                                    ByVal showGhostTrack As Boolean, _
                                    ByVal showGhostPoint As Boolean _
                                )

        ' Nothing happens without a form or without tracks; in the no-track case
        ' Globals.GhostHudDataList keeps its contents from the previous call, since it is only
        ' cleared further down.
        If frm Is Nothing Then Exit Sub

        CM.DebOut($"[GST][UPD][IDX:{index}]", CM.LVL_DEBUG)

        Dim trs As List(Of GhostManagerModule.T_GHOST_TRACK) = GhostManagerModule.GetGhostTracks()
        If trs Is Nothing OrElse trs.Count = 0 Then Exit Sub

        '--- ゴール地点に到達したゴーストがあるか確認する
        Dim hasPendingGoal As Boolean = False
        ' First pass: if any track has a known goal index and the current index has reached it,
        ' the after-goal step counter is kept. With BaseEndIndex 120 on every track, index 119
        ' resets it to 0 while index 120 keeps it.
        For i As Integer = 0 To trs.Count - 1
            Dim tr As GhostManagerModule.T_GHOST_TRACK = trs(i)
            If tr Is Nothing Then Continue For
            If tr.Range.BaseEndIndex < 0 Then Continue For
            If index < tr.Range.BaseEndIndex Then Continue For
            hasPendingGoal = True
            Exit For
        Next
        ' ゴール地点に到達したゴーストがない場合GhostAfterGoalStepをクリアする
        If hasPendingGoal = False Then
            frm.GhostAfterGoalStep = 0
        End If

        '--- 現在位置のゴーストを求め、表示を更新する
        InitGhostHudData()
        ' Second pass, after InitGhostHudData emptied the HUD list: each track appends at most one
        ' HUD entry, in track order and only for a valid cursor point, so the list can be shorter
        ' than the track list.
        For i As Integer = 0 To trs.Count - 1
            Dim tr As GhostManagerModule.T_GHOST_TRACK = trs(i)
            If tr Is Nothing Then Continue For

            '--- ゴースト軌跡の軌跡(Route)の表示を更新する
            Dim targetOvl As GMapOverlay = tr.Overlay
            If targetOvl Is Nothing Then
                targetOvl = ovl
            End If
            If targetOvl Is Nothing Then Continue For

            Dim showNow As Boolean = False
            Dim showPointNow As Boolean = False
            ' The route is shown only when the track is visible, its ShowTrack flag is set and the
            ' caller's showGhostTrack is True; a hidden track keeps showNow False, so its route is
            ' hidden below.
            If tr.Visible Then
                showNow = showGhostTrack AndAlso tr.ShowTrack
            End If
            If tr.Visible Then
                ' EnsureGhostRouteByTrack runs only for visible tracks and before the visibility
                ' loop, so a route it adds is found by name right after.
                GhostManagerModule.EnsureGhostRouteByTrack(frm, targetOvl, tr)
            End If
            For Each rt As GMapRoute In targetOvl.Routes
                If rt Is Nothing Then Continue For
                ' Routes belong to a track when their Name equals TrackId ordinally; all such
                ' routes get the same visibility.
                If Not String.Equals(rt.Name, tr.TrackId, StringComparison.Ordinal) Then Continue For
                rt.IsVisible = showNow
            Next

            '--- Markerの表示ON/OFF
            If tr.Visible = False Then
                '--- 非表示にするゴースト
                For Each mk As GMapMarker In targetOvl.Markers
                    If mk Is Nothing Then Continue For

                    ' Cursor markers are matched either through a T_MARKER_META Tag by MarkerId or
                    ' through a plain String Tag equal to MarkerId; this two-way match is repeated
                    ' in every marker loop of this method.
                    Dim meta As MapMarkerManager.T_MARKER_META = TryCast(mk.Tag, MapMarkerManager.T_MARKER_META)
                    If meta IsNot Nothing Then
                        If String.Equals(meta.MarkerId, tr.MarkerId, StringComparison.Ordinal) Then
                            mk.IsVisible = False
                        End If
                    Else
                        If String.Equals(TryCast(mk.Tag, String), tr.MarkerId, StringComparison.Ordinal) Then
                            mk.IsVisible = False
                        End If
                    End If
                Next
                Continue For
            End If
            ' A visible track with neither Points nor Frames has no position data, so its marker
            ' is hidden; past this check at least one of the two lists exists.
            If tr.Visible AndAlso tr.Points Is Nothing AndAlso tr.Frames Is Nothing Then
                '--- 位置データがないゴーストのマーカーを消しておく
                For Each mk As GMapMarker In targetOvl.Markers
                    If mk Is Nothing Then Continue For

                    Dim meta As MapMarkerManager.T_MARKER_META = TryCast(mk.Tag, MapMarkerManager.T_MARKER_META)
                    If meta IsNot Nothing Then
                        If String.Equals(meta.MarkerId, tr.MarkerId, StringComparison.Ordinal) Then
                            mk.IsVisible = False
                        End If
                    Else
                        If String.Equals(TryCast(mk.Tag, String), tr.MarkerId, StringComparison.Ordinal) Then
                            mk.IsVisible = False
                        End If
                    End If
                Next
                Continue For
            End If
            ' A negative BaseEndIndex means the goal has not been resolved for this track, so its
            ' marker is hidden and no HUD entry is made.
            If tr.Range.BaseEndIndex < 0 Then
                '--- ゴール位置が確定していない場合はマーカーを消し、継続する。
                For Each mk As GMapMarker In targetOvl.Markers
                    If mk Is Nothing Then Continue For

                    Dim meta As MapMarkerManager.T_MARKER_META = TryCast(mk.Tag, MapMarkerManager.T_MARKER_META)
                    If meta IsNot Nothing Then
                        If String.Equals(meta.MarkerId, tr.MarkerId, StringComparison.Ordinal) Then
                            mk.IsVisible = False
                        End If
                    Else
                        If String.Equals(TryCast(mk.Tag, String), tr.MarkerId, StringComparison.Ordinal) Then
                            mk.IsVisible = False
                        End If
                    End If
                Next
                Continue For
            End If

            '--- ゴーストのMAP位置(黒丸/ピン)を更新する
            Dim pt As GhostManagerModule.T_GHOST_POINT
            Dim extra As Integer = 0
            ' extra is non-zero only at or past the goal: with BaseEndIndex 120, index 125 and
            ' GhostAfterGoalStep 3, extra is 3; before index 120 it stays 0 and the normal frame
            ' lookup is used.
            If frm.GhostAfterGoalStep > 0 AndAlso tr.Range.BaseEndIndex >= 0 AndAlso index >= tr.Range.BaseEndIndex Then
                extra = frm.GhostAfterGoalStep
            End If
            CM.DebOut($"[GST][UPD][BRN][Idx:{index}][BaseEnd:{tr.Range.BaseEndIndex}][Extra:{extra}]", CM.LVL_DEBUG)
            '--- GoAfter
            If extra > 0 Then
                ' Any failed check here skips the track through Continue For before the visibility
                ' loop, so its marker keeps whatever visibility it had.
                If frm.MainForm Is Nothing OrElse frm.MainForm.lvwGpx Is Nothing Then Continue For
                If index < 0 OrElse index > frm.MainForm.lvwGpx.Items.Count - 1 Then Continue For
                If tr.Range.BaseEndIndex < 0 OrElse tr.Range.BaseEndIndex > frm.MainForm.lvwGpx.Items.Count - 1 Then Continue For
                If frm.MainForm.lvwGpx.Items(tr.Range.BaseEndIndex).Tag Is Nothing Then Continue For
                ' After the goal the point is built from the base row at the goal index, not the
                ' current index, plus the extra step count.
                pt = GhostManagerModule.BuildGhostPointAfterGoal( _
                    DirectCast(frm.MainForm.lvwGpx.Items(tr.Range.BaseEndIndex).Tag, frmMain.T_GPX_LISTITEM), _
                    tr, _
                    tr.Range.BaseEndIndex, _
                    extra _
                )
                CM.DebOut($"[GST][UPD][AFT][Idx:{index}][SrcA:{pt.SourceIndexA}][SrcB:{pt.SourceIndexB}][Lat:{pt.Latitude:F7}][Lon:{pt.Longitude:F7}]", CM.LVL_DEBUG)
            Else
                '--- ゴーストのデータが範囲オーバーしていたらマーカを消す、続行
                Dim pointCount As Integer = 0
                ' Frames take priority over Points when counting, matching the lookup below.
                If tr.Frames IsNot Nothing Then
                    pointCount = tr.Frames.Count
                ElseIf tr.Points IsNot Nothing Then
                    pointCount = tr.Points.Count
                Else
                    ' データなし
                End If
                ' Outside 0 to pointCount - 1 the ghost has no position for this index, for
                ' example index 300 with 300 frames, so its marker is hidden and no HUD entry is
                ' added.
                If index < 0 OrElse index > pointCount - 1 Then
                    For Each mk As GMapMarker In targetOvl.Markers
                        If mk Is Nothing Then Continue For

                        Dim meta As MapMarkerManager.T_MARKER_META = TryCast(mk.Tag, MapMarkerManager.T_MARKER_META)
                        If meta IsNot Nothing Then
                            If String.Equals(meta.MarkerId, tr.MarkerId, StringComparison.Ordinal) Then
                                mk.IsVisible = False
                            End If
                        Else
                            If String.Equals(TryCast(mk.Tag, String), tr.MarkerId, StringComparison.Ordinal) Then
                                mk.IsVisible = False
                            End If
                        End If
                    Next
                    Continue For
                End If
                ' Because pointCount came from Frames whenever Frames exists and the bounds check
                ' passed, this branch always wins when Frames is set; Points is read only when
                ' Frames is Nothing, and the earlier check guarantees Points exists then.
                If tr.Frames IsNot Nothing AndAlso index <= tr.Frames.Count - 1 Then
                    pt = tr.Frames(index).Point
                    CM.DebOut($"[GST][UPD][FRM][Idx:{index}][SrcA:{pt.SourceIndexA}][SrcB:{pt.SourceIndexB}][Lat:{pt.Latitude:F7}][Lon:{pt.Longitude:F7}]", CM.LVL_DEBUG)
                Else
                    pt = tr.Points(index)
                    CM.DebOut($"[GST][UPD][PNT][Idx:{index}][SrcA:{pt.SourceIndexA}][SrcB:{pt.SourceIndexB}][Lat:{pt.Latitude:F7}][Lon:{pt.Longitude:F7}]", CM.LVL_DEBUG)
                End If
            End If

            ' An invalid point hides the marker and skips both the cursor update and the HUD
            ' entry.
            If pt.IsValid Then
                '--- ゴーストのUI位置を更新する
                UpdateGhostCursorOne(frm, index, tr, pt, targetOvl, tr.CursorOpacity)
                UpdateGhostHudData(frm, index, tr, pt)
                ' The marker shows only when both the caller's showGhostPoint and the track's
                ' ShowCursor are True.
                showPointNow = showGhostPoint AndAlso tr.ShowCursor
            Else
                ' 現在位置を求められない場合
                showPointNow = False
            End If

            '--- Markerの表示ON/OFF
            For Each mk As GMapMarker In targetOvl.Markers
                If mk Is Nothing Then Continue For

                ' Final pass applies showPointNow to this track's markers using the same two-way
                ' Tag match.
                Dim meta As MapMarkerManager.T_MARKER_META = TryCast(mk.Tag, MapMarkerManager.T_MARKER_META)
                If meta IsNot Nothing Then
                    If String.Equals(meta.MarkerId, tr.MarkerId, StringComparison.Ordinal) Then
                        mk.IsVisible = showPointNow
                    End If
                Else
                    If String.Equals(TryCast(mk.Tag, String), tr.MarkerId, StringComparison.Ordinal) Then
                        mk.IsVisible = showPointNow
                    End If
                End If
            Next
        Next

    End Sub

    ''' <summary>
    ''' ゴーストデータ削除
    ''' </summary>
    Public Sub ClearGhost(ByVal ovl As GMapOverlay)

        ' Track removal is delegated to GhostManagerModule with the overlay; this method leaves
        ' the start and goal line drawings and the HUD list untouched.
        GhostManagerModule.ClearGhostTracks(ovl)
        _hasGhost = False

    End Sub

    ''' <summary>
    ''' 現行のゴーストラインから基準範囲（開始～ゴール）を再算出してUIへ反映する。
    ''' </summary>
    Public Function RefreshGhostRangeFromCurrentState(
        ByVal frm As frmMap
    ) As Boolean
        ' Recomputes only the base range from the base rows, without loading a ghost file, and
        ' writes it to the numeric fields; returns True only when a range was applied.
        If frm Is Nothing Then Return False
        If frm.MainForm Is Nothing Then Return False

        Dim lvw As ListView = frm.MainForm.lvwGpx
        If lvw Is Nothing Then Return False
        ' An empty main ListView returns False before any rows are built.
        If lvw.Items.Count <= 0 Then Return False

        Dim baseRows As List(Of frmMain.T_GPX_LISTITEM) = BuildBaseRows(lvw)
        If baseRows Is Nothing Then Return False
        If baseRows.Count < 2 Then Return False

        Dim rng As GhostManagerModule.T_GHOST_RANGE = Nothing
        Dim lineMode As Integer = GhostManagerModule.GetGhostLineMode(frm)

        Select Case lineMode
            Case GhostManagerModule.GHOST_LINE_MODE_NONE
                ' With no lines there is no line-defined range to show, so NONE returns False and
                ' leaves the fields unchanged.
                Return False

            Case GhostManagerModule.GHOST_LINE_MODE_ONE
                ' Same branch rules as GenerateGhostBySetting, but through the base-only resolvers
                ' ResolveBaseRangeOneLine and ResolveBaseRangeByLine.
                If frm.GhostStartLine.IsValid AndAlso frm.GhostGoalLine.IsValid Then
                    Dim line As GhostManagerModule.T_GHOST_LINE = GhostManagerModule.GetActiveGhostLine(frm)
                    rng = GhostManagerModule.ResolveBaseRangeOneLine( _
                        baseRows, _
                        line _
                    )
                Else
                    rng = GhostManagerModule.ResolveBaseRangeByLine( _
                        baseRows, _
                        frm.GhostStartLine, _
                        frm.GhostGoalLine, _
                        3.0 _
                    )
                End If

            Case GhostManagerModule.GHOST_LINE_MODE_TWO
                rng = GhostManagerModule.ResolveBaseRangeByLine( _
                    baseRows, _
                    frm.GhostStartLine, _
                    frm.GhostGoalLine, _
                    3.0 _
                )

            Case Else
                Return False
        End Select

        ' Only the resolver's IsValid flag is checked before the range is shown.
        If Not rng.IsValid Then Return False

        ApplyGhostRangeToUi(frm, rng)
        Return True

    End Function

    ''' <summary>
    ''' Ghostの開始地点と、ゴール地点の行をUIに反映する
    ''' </summary>
    Public Sub ApplyGhostRangeToUi(
        ByVal frm As frmMap, _
        ByVal range As GhostManagerModule.T_GHOST_RANGE _
    )

        If frm Is Nothing Then Exit Sub
        ' An invalid range leaves the fields unchanged.
        If range.IsValid = False Then Exit Sub

        ' Zero-based row indices become one-based values, so BaseStartIndex 0 shows as 1.
        ' NumericUpDown.Value throws ArgumentOutOfRangeException for a value outside the control's
        ' Minimum to Maximum, and a new value raises ValueChanged.
        frm.nudGhostStart.Value = range.BaseStartIndex + 1
        frm.nudGhostGoal.Value = range.BaseEndIndex + 1
        CM.DebOut($"[GUI][END][Start={range.BaseStartIndex + 1}][End={range.BaseEndIndex + 1}]", CM.LVL_DEBUG)

    End Sub

    ' ▼▼▼ゴースト（現在位置）表示
    '--- 指定インデックスのゴーストを更新する
    Private Sub UpdateGhostCursorOne( _
        frm As frmMap, _
        index As Integer, _
        tr As GhostManagerModule.T_GHOST_TRACK, _
        pt As GhostManagerModule.T_GHOST_POINT, _
        ovl As GMapOverlay, _
        tomei As Integer _
    )
        ' The cursor is placed through the form's CPM at the point's latitude and longitude under
        ' tr.MarkerId; the bitmap callback ignores its two index arguments and always builds the
        ' pin from this track, point and transparency.
        frm.CPM.SetCursorMarkerEX(index, ovl, -1, _
            True, _
            False, _
            Nothing, _
            Function(dummyIndex As Integer, dummyDirIndex As Integer) As Bitmap
                Return SelectGhostPinBitmap(frm, tr, pt, tomei)
            End Function, _
            tr.MarkerId, _
            Nothing, _
            pt.Latitude, _
            pt.Longitude _
        )
    End Sub

    '--- ゴーストピン画像の選択
    Private Function SelectGhostPinBitmap( _
        frm As frmMap, _
        tr As GhostManagerModule.T_GHOST_TRACK, _
        pt As GhostManagerModule.T_GHOST_POINT, _
        tomei As Integer _
    ) As Bitmap
        ' The pin direction comes from the point's heading label and the image set from the
        ' track's MarkerPngPath; with no source bitmap the callback returns Nothing.
        Dim dirIndex As Integer = CursorPinManager.ResolveDirIndexFromHead(pt.HeadLabel)
        Dim srcBmp As Bitmap = MapMarkerManager.GetCurrentPinBitmapByDirIndex( _
            tr.MarkerPngPath, _
            dirIndex, _
            True _
        )
        If srcBmp Is Nothing Then
            Return Nothing
        End If

        ' Returns a new translucent copy, so the bitmap from GetCurrentPinBitmapByDirIndex is not
        ' modified.
        Return CreateGhostBitmap(srcBmp, tomei)

    End Function

    ' ゴースト生成
    Private Function CreateGhostBitmap(src As Bitmap, alpha As Integer) As Bitmap
        If src Is Nothing Then Return Nothing

        ' The copy keeps the source size in 32-bit premultiplied ARGB so the scaled alpha is
        ' preserved.
        Dim dst As New Bitmap(src.Width, src.Height, Imaging.PixelFormat.Format32bppPArgb)

        Using g As Graphics = Graphics.FromImage(dst)
            Using ib As New Imaging.ImageAttributes()
                Dim colorMat As New Imaging.ColorMatrix()

                colorMat.Matrix00 = 1.0F
                colorMat.Matrix11 = 1.0F
                colorMat.Matrix22 = 1.0F
                ' The matrix is the identity except the alpha entry, which scales each pixel's
                ' alpha by alpha / 255: 255 leaves the image unchanged, 128 makes a fully opaque
                ' pixel about 50 percent opaque, and 0 makes it invisible. Colors are not altered.
                colorMat.Matrix33 = alpha / 255.0F
                colorMat.Matrix44 = 1.0F

                ib.SetColorMatrix(colorMat)

                g.DrawImage( _
                    src, _
                    New Rectangle(0, 0, dst.Width, dst.Height), _
                    0, _
                    0, _
                    src.Width, _
                    src.Height, _
                    GraphicsUnit.Pixel, _
                    ib _
                )
            End Using
        End Using

        Return dst

    End Function

    ''' <summary>
    ''' lvwGpx.Tag からベース配列を作成する
    ''' </summary>
    Private Function BuildBaseRows(ByVal lvw As ListView) As List(Of frmMain.T_GPX_LISTITEM)

        ' Never returns Nothing: a Nothing ListView gives an empty list.
        Dim rows As New List(Of frmMain.T_GPX_LISTITEM)
        If lvw Is Nothing Then Return rows

        For i As Integer = 0 To lvw.Items.Count - 1
            ' Rows keep ListView order, so base row i is item i; UpdateGhost and
            ' UpdateGhostHudData rely on this by reading lvwGpx.Items(index).Tag directly. A Tag
            ' of another type makes DirectCast throw InvalidCastException.
            Dim row As frmMain.T_GPX_LISTITEM = DirectCast(lvw.Items(i).Tag, frmMain.T_GPX_LISTITEM)
            rows.Add(row)
        Next

        Return rows

    End Function

    ''' <summary>
    ''' ゴーストHUDデータの作成
    ''' </summary>
    Private Sub UpdateGhostHudData _
                            ( _
                                ByVal frm As frmMap, _
                                ByVal index As Integer, _
                                ByVal tr As GhostManagerModule.T_GHOST_TRACK, _
                                ByVal pt As GhostManagerModule.T_GHOST_POINT _
                            )

        ' At most one entry per call is appended to Globals.GhostHudDataList, which
        ' InitGhostHudData must have prepared; every early exit below appends nothing.
        Dim hud As New Globals.T_GHOST_HUD_DATA

        If frm Is Nothing Then Exit Sub

        CM.DebOut($"[GST][HUD][IDX:{index}]", CM.LVL_DEBUG)

        If tr Is Nothing Then Exit Sub
        If tr.SourceRows Is Nothing Then Exit Sub
        If tr.SourceRows.Count = 0 Then Exit Sub
        ' The current index and both base range ends must lie inside the main ListView, and both
        ' ghost range ends inside the track's SourceRows; otherwise this track gets no HUD entry.
        If index < 0 OrElse index > frm.MainForm.lvwGpx.Items.Count - 1 Then Exit Sub
        If frm.MainForm.lvwGpx.Items(index).Tag Is Nothing Then Exit Sub
        If tr.Range.BaseStartIndex < 0 OrElse tr.Range.BaseStartIndex > frm.MainForm.lvwGpx.Items.Count - 1 Then Exit Sub
        If tr.Range.BaseEndIndex < 0 OrElse tr.Range.BaseEndIndex > frm.MainForm.lvwGpx.Items.Count - 1 Then Exit Sub
        If tr.Range.GhostStartIndex < 0 OrElse tr.Range.GhostStartIndex > tr.SourceRows.Count - 1 Then Exit Sub
        If tr.Range.GhostEndIndex < 0 OrElse tr.Range.GhostEndIndex > tr.SourceRows.Count - 1 Then Exit Sub
        '--- frames あり、かつ index がその範囲内に存在する場合はコピーして帰る
        If tr.Frames IsNot Nothing AndAlso index > -1 AndAlso index <= tr.Frames.Count - 1 Then
            '--- ゴーストに HUD がある場合はそっくりコピーする
            If pt.SourceIndexA = tr.Frames(index).Hud.SourceIndexA AndAlso pt.SourceIndexB = tr.Frames(index).Hud.SourceIndexB Then
                ' When the point came from Frames(index), its source indices equal those stored in
                ' the frame's Hud, so the precomputed entry is reused as is; an after-goal point
                ' with different indices falls through to the recomputation below.
                hud = tr.Frames(index).Hud
                Globals.GhostHudDataList.Add(hud)
                Exit Sub
            End If
        End If

        '--- 基準・ゴーストのレコード参照
        Dim baseRow As frmMain.T_GPX_LISTITEM = DirectCast(frm.MainForm.lvwGpx.Items(index).Tag, frmMain.T_GPX_LISTITEM)
        Dim baseStartRow As frmMain.T_GPX_LISTITEM = DirectCast(frm.MainForm.lvwGpx.Items(tr.Range.BaseStartIndex).Tag, frmMain.T_GPX_LISTITEM)
        ' The goal row is read from the main ListView, not from tr.SourceRows, and supplies the
        ' goal distance and time for the remaining values.
        Dim baseEndRow As frmMain.T_GPX_LISTITEM = DirectCast(frm.MainForm.lvwGpx.Items(tr.Range.BaseEndIndex).Tag, frmMain.T_GPX_LISTITEM)

        '--- 表示用（ゴースト）
        hud.GhostName = tr.Name

        ' IsExact feeds the TYPE row, which shows MEAS for an exact point and INTR otherwise.
        hud.IsValid = pt.IsValid
        hud.IsExact = pt.IsExact

        '--- 表示用（基準）
        '          時刻, 経度, 緯度, 標高, 移動距離, 速度, 進行方向、ゴールまでの移動距離, 推定残り時間（相対）
        hud.TimeBase = baseRow.TimeUtc
        hud.LatitudeBase = baseRow.Latitude
        hud.LongitudeBase = baseRow.Longitude
        hud.ElevationBase = baseRow.Elevation
        hud.SpeedBase = baseRow.Speed
        ' Distances count from the range start and are floored at 0: row Distance 1500 with
        ' BaseStartDistance 200 gives 1300.
        hud.DistanceBase = Math.Max(0, baseRow.Distance - tr.BaseStartDistance)
        ' HeadBase is left empty; only the ghost heading is displayed.
        hud.HeadBase = ""
        ' Remaining base distance is goal distance minus start distance minus distance travelled,
        ' floored at 0: goal 5200, start 200 and travelled 1300 give 3700.
        hud.RemainDistanceBase = Math.Max(0, baseEndRow.Distance - tr.BaseStartDistance - hud.DistanceBase)
        ' Remaining base time is the gap between the goal row's and the current row's UTC times,
        ' clamped at 0 once the index is past the goal.
        hud.RemainTimeBaseSeconds = Math.Max(0, (baseEndRow.TimeUtc - baseRow.TimeUtc).TotalSeconds)

        ' Ghost fields are filled only for a valid point; otherwise they keep their defaults and
        ' the formatters print "---" because hud.IsValid is False.
        If pt.IsValid Then
            '--- 表示用（ゴースト）
            '        時刻, 経度, 緯度, 標高, 移動距離, 速度, 進行方向、ゴールまでの移動距離, 推定残り時間（相対）
            hud.TimeGhost = pt.Time
            hud.LatitudeGhost = pt.Latitude
            hud.LongitudeGhost = pt.Longitude
            hud.ElevationGhost = pt.Elevation
            hud.SpeedGhost = pt.Speed
            ' DistanceGhost likewise counts from the ghost's start distance, floored at 0.
            hud.DistanceGhost = Math.Max(0, pt.Distance - tr.GhostStartDistance)
            hud.HeadGhost = pt.HeadLabel
            ' Differences are base minus ghost, so positive means the base is ahead, faster or
            ' higher: 1300 m against 1250 m gives DistanceDiff +50.
            hud.DistanceDiff = hud.DistanceBase - hud.DistanceGhost
            hud.SpeedDiff = baseRow.Speed - pt.Speed
            hud.ElevationDiff = baseRow.Elevation - pt.Elevation
            ' Straight-line separation between the base and ghost positions in meters, as computed
            ' by GeoDistance.GetDistanceMeters.
            hud.PositionDiffMeters = GeoDistance.GetDistanceMeters(baseRow.Latitude, baseRow.Longitude, pt.Latitude, pt.Longitude)
            hud.RemainDistanceGhost = pt.RemainDistance
            hud.RemainTimeGhostSeconds = pt.RemainSeconds
            ' TimeGap is the ghost's remaining seconds minus the base's: 400 against 420 gives
            ' -20.
            hud.TimeGapSeconds = hud.RemainTimeGhostSeconds - hud.RemainTimeBaseSeconds
            hud.TimeDiffSeconds = pt.TimeDiffSeconds
            hud.SourceIndexA = pt.SourceIndexA
            hud.SourceIndexB = pt.SourceIndexB
        End If

        ' An entry for an invalid point still carries the name and all base fields.
        Globals.GhostHudDataList.Add(hud)

    End Sub

    ''' <summary>
    ''' ゴーストHUDデータの初期化
    ''' </summary>
    Public Sub InitGhostHudData()
        ' Creates the list on first use, otherwise clears it in place so every holder of this list
        ' reference sees it emptied.
        If Globals.GhostHudDataList Is Nothing Then
            Globals.GhostHudDataList = New List(Of Globals.T_GHOST_HUD_DATA)
        Else
            Globals.GhostHudDataList.Clear()
        End If
    End Sub

    Private Function GetGhostTimeGapSeconds(hud As Globals.T_GHOST_HUD_DATA) As Double
        ' Same subtraction as TimeGapSeconds in UpdateGhostHudData: ghost remaining seconds minus
        ' base remaining seconds.
        Return hud.RemainTimeGhostSeconds - hud.RemainTimeBaseSeconds
    End Function

    Private Function BuildGhostHudLabelOnlyData(ghostName As String) As Globals.T_GHOST_HUD_DATA
        ' Placeholder for label-only layouts: only the name is real, IsValid False makes any value
        ' formatter print "---", times are Date.MinValue and source indices -1.
        Return New Globals.T_GHOST_HUD_DATA() With { _
            .GhostName = ghostName, _
            .IsValid = False, _
            .IsExact = False, _
            .TimeBase = Date.MinValue, _
            .TimeGhost = Date.MinValue, _
            .SourceIndexA = -1, _
            .SourceIndexB = -1 _
        }
    End Function

    ''' <summary>
    ''' ゴーストHUD用の1行分文字列配列を組み立てる。
    ''' 表示フラグ(mask)を参照し、表示対象の項目だけをそのまま列挙する。
    ''' </summary>
    Public Function BuildGhostHudLines(
        hud As Globals.T_GHOST_HUD_DATA,
        mask As UInteger,
        Optional labelOnly As Boolean = False
    ) As String()
        ' One text row per selected field in a fixed order, LATI through TIMG, independent of
        ' which mask bits are set; each row starts with a 4-letter tag and two spaces.
        Dim lines As New List(Of String)
        Dim typeText As String = ""

        ' TYPE text is MEAS for an exact point, INTR for an interpolated one and --- when the HUD
        ' entry is invalid.
        If hud.IsValid Then
            typeText = If(hud.IsExact, "MEAS", "INTR")
        Else
            typeText = "---"
        End If

        ' Label-only rows pad the value part with blanks as wide as a sample value, so the layout
        ' can be sized before real data exists.
        If labelOnly Then
            '--- LATI / LONG
            If (mask And Globals.GHOST_HUD_MASK_LATI) <> 0 Then
                ' The sample "123.1234567890" is 14 characters, so the row is the 6-character
                ' prefix plus 14 spaces, 20 characters in all.
                lines.Add("LATI  " + Space("123.1234567890".Length))
            End If
            If (mask And Globals.GHOST_HUD_MASK_LONG) <> 0 Then
                lines.Add("LONG  " + Space("123.1234567890".Length))
            End If
            '--- ELEV
            If (mask And Globals.GHOST_HUD_MASK_ELEV) <> 0 Then
                lines.Add("ELEV  " + Space("1234.00 m".Length))
            End If
            '--- SPED
            If (mask And Globals.GHOST_HUD_MASK_SPED) <> 0 Then
                lines.Add("SPED  " + Space("12345.00 km/h".Length))
            End If
            '--- DIST
            If (mask And Globals.GHOST_HUD_MASK_DIST) <> 0 Then
                lines.Add("DIST  " + Space("12345678 m".Length))
            End If
            '--- HEAD
            If (mask And Globals.GHOST_HUD_MASK_HEAD) <> 0 Then
                lines.Add("HEAD  " + Space("ABC".Length))
            End If
            '--- TYPE（実測・補間）
            If (mask And Globals.GHOST_HUD_MASK_TYPE) <> 0 Then
                ' TYPE reserves 4 blanks, the width of MEAS or INTR.
                lines.Add("TYPE  " + Space(4))
            End If
            '--- EDIF
            If (mask And Globals.GHOST_HUD_MASK_EDIF) <> 0 Then
                lines.Add("EDIF  " + Space("+1234.00 m".Length))
            End If
            '--- SDIF
            If (mask And Globals.GHOST_HUD_MASK_SDIF) <> 0 Then
                lines.Add("SDIF  " + Space("+12345678 m".Length))
            End If
            '--- TDIF
            If (mask And Globals.GHOST_HUD_MASK_TDIF) <> 0 Then
                lines.Add("TDIF  " + Space("+12345678 m".Length))
            End If
            '--- DDIF
            If (mask And Globals.GHOST_HUD_MASK_DDIF) <> 0 Then
                lines.Add("DDIF  " + Space("+12345678 m".Length))
            End If
            '--- PDIF
            If (mask And Globals.GHOST_HUD_MASK_PDIF) <> 0 Then
                lines.Add("PDIF  " + Space("+12345678 m".Length))
            End If
            '--- 基準: DSTB
            If (mask And Globals.GHOST_HUD_MASK_DST) <> 0 Then
                ' The DST bit produces two rows, DSTB for the base and DSTG for the ghost; the TIM
                ' bit below does the same with TIMB and TIMG.
                lines.Add("DSTB  " + Space("12345678 m".Length))
            End If
            '--- ゴースト/基準: DSTG
            If (mask And Globals.GHOST_HUD_MASK_DST) <> 0 Then
                lines.Add("DSTG  " + Space("12345678 m".Length))
            End If
            '--- ゴースト/基準: TIM1
            If (mask And Globals.GHOST_HUD_MASK_TIM) <> 0 Then
                lines.Add("TIMB  " + Space("+12345678.00 s".Length))
            End If
            '--- ゴースト/基準: TIM2
            If (mask And Globals.GHOST_HUD_MASK_TIM) <> 0 Then
                lines.Add("TIMG  " + Space("+12345678.00 s".Length))
            End If
        Else
            If (mask And Globals.GHOST_HUD_MASK_LATI) <> 0 Then
                ' F10 prints ten decimals with the invariant culture, for example 35.1234567890.
                lines.Add("LATI  " + FormatHudValue(hud.IsValid, hud.LatitudeGhost, "F10"))
            End If
            If (mask And Globals.GHOST_HUD_MASK_LONG) <> 0 Then
                lines.Add("LONG  " + FormatHudValue(hud.IsValid, hud.LongitudeGhost, "F10"))
            End If
            If (mask And Globals.GHOST_HUD_MASK_ELEV) <> 0 Then
                lines.Add("ELEV  " + FormatHudValue(hud.IsValid, hud.ElevationGhost, "F2") + " m")
            End If
            If (mask And Globals.GHOST_HUD_MASK_SPED) <> 0 Then
                lines.Add("SPED  " + FormatHudValue(hud.IsValid, hud.SpeedGhost, "F2") + " km/h")
            End If
            If (mask And Globals.GHOST_HUD_MASK_DIST) <> 0 Then
                lines.Add("DIST  " + FormatHudValue(hud.IsValid, hud.DistanceGhost, "F2") + " m")
            End If
            If (mask And Globals.GHOST_HUD_MASK_HEAD) <> 0 Then
                ' HEAD shows the ghost's heading label verbatim, or --- when invalid.
                lines.Add("HEAD  " + If(hud.IsValid, hud.HeadGhost, "---"))
            End If
            '--- ゴースト／基準 TYPE
            '      表示内容:TYPE　　文字数:4
            If (mask And Globals.GHOST_HUD_MASK_TYPE) <> 0 Then
                lines.Add("TYPE  " + typeText)
            End If
            '--- ゴースト／基準 EDIF　標高差　※基準の方が高い場合"+"付加
            '      表示内容:EDIF "-1234.xx m"
            If (mask And Globals.GHOST_HUD_MASK_EDIF) <> 0 Then
                ' Signed fields use HUD_SIGN_YES, so a positive base-minus-ghost difference gets a
                ' leading +, as in +12.35 m.
                lines.Add("EDIF  " + FormatHudValue(hud.IsValid, hud.ElevationDiff, "F2", HUD_SIGN_YES) + " m")
            End If
            '--- ゴースト／基準 SDIF　速度差　※基準の方が大きい場合"+"付加
            '      表示内容:SDIF "-1234.xx km/h"
            If (mask And Globals.GHOST_HUD_MASK_SDIF) <> 0 Then
                lines.Add("SDIF  " + FormatHudValue(hud.IsValid, hud.SpeedDiff, "F2", HUD_SIGN_YES) + " km/h")
            End If
            '--- ゴースト／基準 TDIF　時刻差
            '      表示内容:TDIF "-1234.xxx s"
            If (mask And Globals.GHOST_HUD_MASK_TDIF) <> 0 Then
                ' TDIF uses three decimals, unlike the other differences.
                lines.Add("TDIF  " + FormatHudValue(hud.IsValid, hud.TimeDiffSeconds, "F3", HUD_SIGN_YES) + " s")
            End If
            '--- ゴースト／基準 DDIF　距離差　※基準の方が進んでいる場合"+"付加
            '      表示内容:DDIF "-1234.xx m"
            If (mask And Globals.GHOST_HUD_MASK_DDIF) <> 0 Then
                lines.Add("DDIF  " + FormatHudValue(hud.IsValid, hud.DistanceDiff, "F2", HUD_SIGN_YES) + " m")
            End If
            '--- ゴースト／基準 PDIF　位置差
            '      表示内容:PDIF " 1234.xx m"
            If (mask And Globals.GHOST_HUD_MASK_PDIF) <> 0 Then
                ' PDIF is a distance, so SignSpaceOnly makes it always start with a space instead
                ' of a sign: 12.5 becomes " 12.50".
                lines.Add("PDIF  " + FormatHudValue(hud.IsValid, hud.PositionDiffMeters, "F2", HUD_SIGN_YES, HUD_SIGN_YES) + " m")
            End If
            '--- 基準: DSTB
            If (mask And Globals.GHOST_HUD_MASK_DST) <> 0 Then
                ' Base remaining values pass True for validity, so DSTB and TIMB show numbers even
                ' when the ghost point is invalid.
                lines.Add("DSTB  " + FormatHudValue(True, hud.RemainDistanceBase, "F2") + " m")
            End If
            '--- ゴースト/基準: DSTG
            If (mask And Globals.GHOST_HUD_MASK_DST) <> 0 Then
                lines.Add("DSTG  " + FormatHudValue(hud.IsValid, hud.RemainDistanceGhost, "F2") + " m")
            End If
            '--- ゴースト/基準: TIM1   推定残り時間（相対）
            If (mask And Globals.GHOST_HUD_MASK_TIM) <> 0 Then
                lines.Add("TIMB  " + FormatHudValue(True, hud.RemainTimeBaseSeconds, "F2") + " s")
            End If
            '--- ゴースト/基準: TIM2   推定残り時間（相対）
            If (mask And Globals.GHOST_HUD_MASK_TIM) <> 0 Then
                lines.Add("TIMG  " + FormatHudValue(hud.IsValid, hud.RemainTimeGhostSeconds, "F2") + " s")
            End If
            ' Rows are joined with | only for the debug log; the returned array keeps them
            ' separate.
            Call CM.DebOut("[GHD][HUD][LIN][" & String.Join("|", lines.ToArray()) & "]", CM.LVL_DEBUG)
        End If

        Return lines.ToArray()
    End Function

    Public Function BuildGhostHudLinesMulti(
        huds As List(Of Globals.T_GHOST_HUD_DATA),
        mask As UInteger,
        labelOnly As Boolean
    ) As String()
        ' With several ghosts each gets one line showing a single field; with exactly one ghost
        ' the full multi-row layout of BuildGhostHudLines is returned.
        Dim lines As New List(Of String)
        Dim hudMask As UInteger
        Dim tracks As List(Of GhostManagerModule.T_GHOST_TRACK) = GhostManagerModule.GetGhostTracks()
        Dim ghostCount As Integer = 0

        If huds IsNot Nothing Then
            ghostCount = huds.Count
        End If
        ' In label-only mode the line count is the larger of the HUD entry count and the track
        ' count, so space is reserved for ghosts that currently have no entry.
        If labelOnly AndAlso tracks IsNot Nothing AndAlso tracks.Count > ghostCount Then
            ghostCount = tracks.Count
        End If
        ' No ghosts gives an empty array.
        If ghostCount <= 0 Then
            Return lines.ToArray()
        End If

        If ghostCount = 1 Then
            If labelOnly Then
                ' A single label-only layout uses the first track's name, or an empty name when no
                ' track is registered.
                If tracks IsNot Nothing AndAlso tracks.Count > 0 Then
                    Return BuildGhostHudLines(BuildGhostHudLabelOnlyData(tracks(0).Name), mask, labelOnly)
                End If
                Return BuildGhostHudLines(BuildGhostHudLabelOnlyData(""), mask, labelOnly)
            End If

            If huds Is Nothing Then
                Return lines.ToArray()
            End If
            If huds.Count <= 0 Then
                Return lines.ToArray()
            End If

            ' Value mode with one ghost shows its entry across every row selected by mask.
            Return BuildGhostHudLines(huds(0), mask, labelOnly)
        End If

        ' Value mode with several ghosts needs HUD entries; without them the result is empty.
        If labelOnly = False Then
            If huds Is Nothing Then
                Return lines.ToArray()
            End If
            If huds.Count <= 0 Then
                Return lines.ToArray()
            End If
        End If

        ' Only the lowest set bit of mask is shown per ghost line: a mask with bits 2 and 5 set
        ' shows only the field for bit 2.
        hudMask = GetFirstGhostHudMask(mask)
        If hudMask = 0 Then
            Return lines.ToArray()
        End If

        If labelOnly Then
            ' Label lines are identical, a blank name column followed by the field label, one per
            ' counted ghost.
            For i As Integer = 0 To ghostCount - 1
                lines.Add(BuildGhostHudMultiLineLabel(hudMask))
            Next
            Return lines.ToArray()
        End If

        ' Value lines follow the order of huds, so a track without an entry this step has no line.
        For i As Integer = 0 To huds.Count - 1
            lines.Add(BuildGhostHudMultiLineValue(huds(i), hudMask))
        Next

        CM.DebOut("[GHD][HUD][MLN][" & String.Join("|", lines.ToArray()) & "]", CM.LVL_DEBUG)

        Return lines.ToArray()
    End Function

    Private Function GetFirstGhostHudMask(mask As UInteger) As UInteger
        Dim i As Integer

        ' Scans bits 0 to 14 from the lowest upward and returns the first one set, so mask 12
        ' gives 4; bits 15 and above are ignored, and 0 means nothing to show.
        For i = 0 To 14
            Dim bit As UInteger = 1UI << i
            If (mask And bit) <> 0UI Then
                Return bit
            End If
        Next

        Return 0UI
    End Function

    Private Function BuildGhostHudMultiLineLabel(mask As UInteger) As String
        ' A blank 10-character name column, a space, then the label text.
        Return PadGhostName("") + " " + BuildGhostHudValueLabel(mask)
    End Function

    Private Function BuildGhostHudMultiLineValue(hud As Globals.T_GHOST_HUD_DATA, mask As UInteger) As String
        Return PadGhostName(hud.GhostName) + " " + BuildGhostHudValueText(hud, mask)
    End Function

    Private Function PadGhostName(name As String) As String
        ' Nothing becomes empty; longer names are cut to 10 characters and shorter ones padded to
        ' 10 with spaces, keeping value columns aligned, so "abcdefghijkl" becomes "abcdefghij".
        Dim s As String = If(name, "")

        If s.Length > 10 Then
            s = s.Substring(0, 10)
        End If

        Return s.PadRight(10)
    End Function

    Private Function BuildGhostHudValueLabel(mask As UInteger) As String
        ' The ElseIf order matches BuildGhostHudValueText and only the first matching field is
        ' returned, so callers pass a single bit; in this one-line view the DST and TIM bits give
        ' only the ghost labels DSTG and TIMG.
        If (mask And Globals.GHOST_HUD_MASK_LATI) <> 0UI Then
            Return "LATI  " + Space("123.1234567890".Length)
        ElseIf (mask And Globals.GHOST_HUD_MASK_LONG) <> 0UI Then
            Return "LONG  " + Space("123.1234567890".Length)
        ElseIf (mask And Globals.GHOST_HUD_MASK_ELEV) <> 0UI Then
            Return "ELEV  " + Space("1234.00 m".Length)
        ElseIf (mask And Globals.GHOST_HUD_MASK_SPED) <> 0UI Then
            Return "SPED  " + Space("12345.00 km/h".Length)
        ElseIf (mask And Globals.GHOST_HUD_MASK_DIST) <> 0UI Then
            Return "DIST  " + Space("12345678 m".Length)
        ElseIf (mask And Globals.GHOST_HUD_MASK_HEAD) <> 0UI Then
            Return "HEAD  " + Space("ABC".Length)
        ElseIf (mask And Globals.GHOST_HUD_MASK_TYPE) <> 0UI Then
            Return "TYPE  " + Space(4)
        ElseIf (mask And Globals.GHOST_HUD_MASK_EDIF) <> 0UI Then
            Return "EDIF  " + Space("+1234.00 m".Length)
        ElseIf (mask And Globals.GHOST_HUD_MASK_SDIF) <> 0UI Then
            Return "SDIF  " + Space("+12345678 m".Length)
        ElseIf (mask And Globals.GHOST_HUD_MASK_TDIF) <> 0UI Then
            Return "TDIF  " + Space("+12345678 m".Length)
        ElseIf (mask And Globals.GHOST_HUD_MASK_DDIF) <> 0UI Then
            Return "DDIF  " + Space("+12345678 m".Length)
        ElseIf (mask And Globals.GHOST_HUD_MASK_PDIF) <> 0UI Then
            Return "PDIF  " + Space("+12345678 m".Length)
        ElseIf (mask And Globals.GHOST_HUD_MASK_DST) <> 0UI Then
            Return "DSTG  " + Space("12345678 m".Length)
        ElseIf (mask And Globals.GHOST_HUD_MASK_TIM) <> 0UI Then
            Return "TIMG  " + Space("+12345678.00 s".Length)
        End If

        ' A mask matching none of the fields gives an empty label.
        Return ""
    End Function

    Private Function BuildGhostHudValueText(hud As Globals.T_GHOST_HUD_DATA, mask As UInteger) As String
        Dim typeText As String

        ' Same TYPE text rules as BuildGhostHudLines.
        If hud.IsValid Then
            typeText = If(hud.IsExact, "MEAS", "INTR")
        Else
            typeText = "---"
        End If

        ' Formats exactly one field with the same decimals, units and sign rules as the multi-row
        ' view.
        If (mask And Globals.GHOST_HUD_MASK_LATI) <> 0UI Then
            Return "LATI  " + FormatHudValue(hud.IsValid, hud.LatitudeGhost, "F10")
        ElseIf (mask And Globals.GHOST_HUD_MASK_LONG) <> 0UI Then
            Return "LONG  " + FormatHudValue(hud.IsValid, hud.LongitudeGhost, "F10")
        ElseIf (mask And Globals.GHOST_HUD_MASK_ELEV) <> 0UI Then
            Return "ELEV  " + FormatHudValue(hud.IsValid, hud.ElevationGhost, "F2") + " m"
        ElseIf (mask And Globals.GHOST_HUD_MASK_SPED) <> 0UI Then
            Return "SPED  " + FormatHudValue(hud.IsValid, hud.SpeedGhost, "F2") + " km/h"
        ElseIf (mask And Globals.GHOST_HUD_MASK_DIST) <> 0UI Then
            Return "DIST  " + FormatHudValue(hud.IsValid, hud.DistanceGhost, "F2") + " m"
        ElseIf (mask And Globals.GHOST_HUD_MASK_HEAD) <> 0UI Then
            Return "HEAD  " + If(hud.IsValid, hud.HeadGhost, "---")
        ElseIf (mask And Globals.GHOST_HUD_MASK_TYPE) <> 0UI Then
            Return "TYPE  " + typeText
        ElseIf (mask And Globals.GHOST_HUD_MASK_EDIF) <> 0UI Then
            Return "EDIF  " + FormatHudValue(hud.IsValid, hud.ElevationDiff, "F2", HUD_SIGN_YES) + " m"
        ElseIf (mask And Globals.GHOST_HUD_MASK_SDIF) <> 0UI Then
            Return "SDIF  " + FormatHudValue(hud.IsValid, hud.SpeedDiff, "F2", HUD_SIGN_YES) + " km/h"
        ElseIf (mask And Globals.GHOST_HUD_MASK_TDIF) <> 0UI Then
            Return "TDIF  " + FormatHudValue(hud.IsValid, hud.TimeDiffSeconds, "F3", HUD_SIGN_YES) + " s"
        ElseIf (mask And Globals.GHOST_HUD_MASK_DDIF) <> 0UI Then
            Return "DDIF  " + FormatHudValue(hud.IsValid, hud.DistanceDiff, "F2", HUD_SIGN_YES) + " m"
        ElseIf (mask And Globals.GHOST_HUD_MASK_PDIF) <> 0UI Then
            Return "PDIF  " + FormatHudValue(hud.IsValid, hud.PositionDiffMeters, "F2", HUD_SIGN_YES, HUD_SIGN_YES) + " m"
        ElseIf (mask And Globals.GHOST_HUD_MASK_DST) <> 0UI Then
            Return "DSTG  " + FormatHudValue(hud.IsValid, hud.RemainDistanceGhost, "F2") + " m"
        ElseIf (mask And Globals.GHOST_HUD_MASK_TIM) <> 0UI Then
            Return "TIMG  " + FormatHudValue(hud.IsValid, hud.RemainTimeGhostSeconds, "F2") + " s"
        End If

        ' A mask matching none of the fields gives an empty value text.
        Return ""
    End Function

    Private Function FormatHudValue( _
        isValid As Boolean, _
        value As Double, _
        fmt As String, _
        Optional showSign As Boolean = HUD_SIGN_NO, _
        Optional SignSpaceOnly As Boolean = HUD_SIGN_NO _
    ) As String
        ' An invalid value prints --- whatever the format or sign settings.
        If isValid = False Then
            Return "---"
        End If

        ' With showSign, positives get +, negatives keep their own -, and zero gets a space: F2
        ' gives +3.46 for 3.456, -2.00 for -2 and " 0.00" for 0. SignSpaceOnly skips the sign
        ' cases so every value gets the space; NaN is neither above nor below 0 and also gets the
        ' space.
        If showSign Then
            If SignSpaceOnly = False Then
                If value > 0 Then
                    Return "+" & value.ToString(fmt, CultureInfo.InvariantCulture)
                End If
                If value < 0 Then
                    Return value.ToString(fmt, CultureInfo.InvariantCulture)
                End If
            End If
            '--- 符号がつかない場合は数値列の右寄せ用にスペース1を入れる
            Return " " & value.ToString(fmt, CultureInfo.InvariantCulture)
        Else
            ' The invariant culture keeps a period as decimal separator whatever the system
            ' locale.
            Return value.ToString(fmt, CultureInfo.InvariantCulture)
        End If
        
    End Function

    ''' <summary>
    ''' ライン設定値を共有用テキストに変換する。
    ''' </summary>
    Public Function BuildGhostLineText(ByVal lineName As String, ByVal line As GhostManagerModule.T_GHOST_LINE) As String

        ' A blank name or an invalid line gives an empty string.
        If String.IsNullOrWhiteSpace(lineName) Then Return ""
        If line.IsValid = False Then Return ""

        ' Format is NAME,lat1,lon1,lat2,lon2 with the name trimmed and upper-cased and each
        ' coordinate in F10 invariant form, so " start " gives
        ' START,35.0000000000,139.0000000000,...
        Return lineName.Trim().ToUpperInvariant() & "," & _
               line.Lat1.ToString("F10", CultureInfo.InvariantCulture) & "," & _
               line.Lon1.ToString("F10", CultureInfo.InvariantCulture) & "," & _
               line.Lat2.ToString("F10", CultureInfo.InvariantCulture) & "," & _
               line.Lon2.ToString("F10", CultureInfo.InvariantCulture)

    End Function

    ''' <summary>
    ''' スタートラインをクリップボードへコピーする。
    ''' </summary>
    Public Function CopyGhostStartLineToClipboard(frm As frmMap) As Boolean

        If frm Is Nothing Then Return False
        ' The validity check ensures the text passed to Clipboard.SetText is non-empty, since
        ' SetText throws on an empty string.
        If frm.GhostStartLine.IsValid = False Then Return False

        ' Windows Forms clipboard access requires the calling thread to be in a single-threaded
        ' apartment.
        Clipboard.SetText(BuildGhostLineText("START", frm.GhostStartLine))
        Return True

    End Function

    ''' <summary>
    ''' ゴールラインをクリップボードへコピーする。
    ''' </summary>
    Public Function CopyGhostGoalLineToClipboard(frm As frmMap) As Boolean

        If frm Is Nothing Then Return False
        ' Same flow as the start copy, with the GOAL prefix and the stored goal line.
        If frm.GhostGoalLine.IsValid = False Then Return False

        Clipboard.SetText(BuildGhostLineText("GOAL", frm.GhostGoalLine))
        Return True

    End Function

End Module
