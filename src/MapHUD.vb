' Draws a semi-transparent overlay on a GMapControl that shows the cell texts of one ListViewItem
' against Globals.LVW_COL_NAMES, optionally with the column names as labels. MapHUD_Init embeds
' the control in the map, scales the layout for DPI and fills it with blanks. MapHUD_Update copies
' an item's texts into _hudTexts and invalidates, and pnlHUD_Paint draws from that buffer.
' ApplyDpiLayout converts the design-unit offsets to pixels through ScaleHud. xValue, the x where
' values start, depends on HUD_WIDTH_INDEX, which a click on the panel flips between 0 and 1.
' SetPanelSide places the control against one side of the map.
Imports GMap.NET.WindowsForms
Imports System.Text.RegularExpressions

Public Class MapHUD
    Private target As GMapControl
    Private mapForm As frmMap

    Public Sub New()
        InitializeComponent()
        Me.AutoScaleMode = Windows.Forms.AutoScaleMode.Dpi
    End Sub

    ''' <summary>
    ''' Layout in design units at HUD_DESIGN_DPI. MapHUD_SetLayout writes these, and ApplyDpiLayout
    ''' derives the pixel fields below from them.
    ''' </summary>
    Private _hudLeftBase As Integer = 10
    Private _hudTopBase As Integer = 10
    Private _vGapBase As Integer = 26
    Private _hGapBase As Integer = 0

    ''' <summary>
    ''' Pixel values actually used for drawing, overwritten by each ApplyDpiLayout call.
    ''' </summary>
    Private _hudLeft As Integer = 10
    Private _hudTop As Integer = 10
    Private _vGap As Integer = 26
    Private _hGap As Integer = 0

    Private _hudTextColor As Color = Color.Black
    ''' <summary>
    ''' Pixel width of the label column; 0 means it is not yet measured.
    ''' </summary>
    Private _labelW As Integer = 0
    ''' <summary>
    ''' Per-column display strings filled by MapHUD_Update and read during paint. Index 0 is never
    ''' drawn, and the last index may hold the photo file name.
    ''' </summary>
    Private _hudTexts() As String = Array.Empty(Of String)()

    ''' <summary>
    ''' Evaluates to 120 design units, scaled through ScaleHud before use.
    ''' </summary>
    Private Const HUD_LABEL_WIDTH_FIXED As Integer = CInt(60 * (10 / 5))  '幅-60-->120
    Private Const HUD_CTRL_WIDTH_FIXED As Integer = 397

    ''' <summary>
    ''' A value of 0 hides labels and uses the narrower width from GetHudWidth. Any other value
    ''' draws labels and uses the full control width.
    ''' </summary>
    Private HUD_WIDTH_INDEX As Integer = 0
    ''' <summary>
    ''' X where value text starts, set by ApplyDpiLayout and ToggleHudWidth.
    ''' </summary>
    Dim xValue As Integer = 0

    Public Const PANEL_POS_LEFT As Integer = 0
    Public Const PANEL_POS_RIGHT As Integer = 1
    Public Const PANEL_POS_TOP As Integer = 2
    Public Const PANEL_POS_BOTTOM As Integer = 3
    Public Const PANEL_POS_CUSTOM As Integer = 9

    Private Const PANEL_MARGIN As Integer = 12
    Private Const HUD_DESIGN_DPI As Integer = 192
    ''' <summary>
    ''' Last side passed to SetPanelSide, reused by ToggleHudWidth after the width changes.
    ''' </summary>
    Private _currentPanelPos As Integer = PANEL_POS_RIGHT

    Public Sub MapHUD_Init(gmap As GMapControl)

        ' Kept so ToggleHudWidth can reposition the control. The steps below run in a set order:
        ' parent to the map, style, set width mode 1, compute the layout, clear, then fill and
        ' raise.
        target = gmap

        '--- フォームの HUD パネルの中に”埋め込む”ため（共通仕様である） 
        CM.DumpFormDpiInfo(Me, "HUD")
        ' The parent check lets Init run again without re-adding the control. From here on, Left
        ' and Top are relative to the map.
        If Me.Parent IsNot gmap Then
            gmap.Controls.Add(Me)   ' フォームではなく、親コントロール（GMapControl）に追加
        End If

        '--- "透明"のうちには入らない
        Me.BackColor = Color.FromArgb(Globals.MAP_ALPHA, 255, 255, 255)

        '--- no Flicker  no issue!?
        EnableNoFlicker(pnlHUD)

        '--- auto or fixed length for content control
        HUD_WIDTH_INDEX = 1 '2017.7.11 Long on default

        '--- ★ ここで DPI を考慮してレイアウトをまとめて再計算
        ApplyDpiLayout()

        '--- item clear
        MapHUD_Clear()

        '--- ★ 以下を確実に実行する！
        pnlHUD.Dock = DockStyle.Fill
        ' Raises the HUD above the map's other child controls so they do not cover it.
        BringToFront()

    End Sub

    Public Sub MapHUD_Clear()

        ' Builds an item with one blank cell per entry of LVW_COL_NAMES (its own text plus Length
        ' - 1 subitems) and an empty Name. The update path therefore shows blank values and skips
        ' the photo lookup.
        Dim dummyItem As New ListViewItem("")

        ' Set empty string for each Globals.LVW_COL_NAMES subitem
        For i As Integer = 1 To Globals.LVW_COL_NAMES.Length - 1
            dummyItem.SubItems.Add("")  ' Add empty subitem for each column
        Next
        ' Call MapHUD_Update with the empty item
        MapHUD_Update(dummyItem)
    End Sub

    Public Sub SetPanelSide(gmap As GMapControl, pos As Integer)

        ' The margin is DPI-scaled like the rest of the layout. Positions use the current Me.Width
        ' and Me.Height, so the size must be final before this call.
        Dim margin As Integer = ScaleHud(PANEL_MARGIN)
        _currentPanelPos = pos

        ' Anchors keep the chosen edge when the map resizes. TOP and BOTTOM centre horizontally
        ' with integer division, so a map 1000 wide and a HUD 397 wide give Left 301.
        Select Case pos
            Case PANEL_POS_RIGHT
                Me.Anchor = AnchorStyles.Top Or AnchorStyles.Right
                Me.Left = gmap.Width - Me.Width - margin
                Me.Top = margin

            Case PANEL_POS_LEFT
                Me.Anchor = AnchorStyles.Top Or AnchorStyles.Left
                Me.Left = margin
                Me.Top = margin

            Case PANEL_POS_TOP
                Me.Anchor = AnchorStyles.Top
                Me.Left = (gmap.Width - Me.Width) \ 2
                Me.Top = margin

            Case PANEL_POS_BOTTOM
                Me.Anchor = AnchorStyles.Bottom
                Me.Left = (gmap.Width - Me.Width) \ 2
                Me.Top = gmap.Height - Me.Height - margin

            Case PANEL_POS_CUSTOM
                Me.Anchor = AnchorStyles.Top Or AnchorStyles.Left
                Me.Location = New Point(ScaleHud(50), ScaleHud(50)) '左上にいい感じに配置

            ' Unknown values behave like PANEL_POS_RIGHT, while _currentPanelPos still stores the
            ' given value.
            Case Else   '省略された場合
                Me.Anchor = AnchorStyles.Top Or AnchorStyles.Right
                Me.Left = gmap.Width - Me.Width - margin
                Me.Top = margin
        End Select

        Me.BringToFront()
    End Sub

    Public Sub MapHUD_Update(it As ListViewItem)

        Dim NumOfitem As Integer = Globals.LVW_COL_NAMES.Length    'selection item of HUD dispalay.

        Dim ih As String = ""
        Dim iu As String = ""

        'text to show which photo is this. 
        Dim photoName As String = ""

        ' A fresh buffer is allocated on each call, sized to LVW_COL_NAMES rather than to the
        ' item, so old values never carry over. With a null item, every entry stays Nothing.
        _hudTexts = New String(NumOfitem - 1) {}

        If Not it Is Nothing Then

            If Not it.Tag Is Nothing Then ih = it.Tag.ToString()
            iu = it.Name

        End If

        DebOut("[HUD][UPD][Tag:" & ih & "][Name:" & iu & "]", CM.LVL_DEBUG)

        If Not it Is Nothing Then

            For i As Integer = 0 To NumOfitem - 1
                ' Cells beyond the item's subitem count become empty strings.
                If i < it.SubItems.Count Then
                    _hudTexts(i) = it.SubItems(i).Text
                Else
                    _hudTexts(i) = ""
                End If
            Next
            'origitem name is photo's UID. 
            If it.Name <> "" Then
                ' A non-empty Name is treated as the photo UID. The looked-up file name replaces
                ' the text of the last column, which is the last row drawn.
                Dim itu As String = it.Name
                photoName = photoName & PhotoGpxModule.GetPhotoFileNameByUid(itu)
                _hudTexts(NumOfitem - 1) = photoName
            End If
        End If

        ' Only invalidates; drawing happens in pnlHUD_Paint from _hudTexts.
        pnlHUD.Invalidate()

    End Sub

    Public Sub EnsureLabelWidth(autoMode As Boolean)

        ' Fixed mode always overwrites _labelW. Auto mode measures only when _labelW is 0 or less,
        ' so an existing width is kept until MapHUD_ResetLabelWidth or ApplyDpiLayout zeroes it.
        If Not autoMode Then
            ' -----------  Fixed width ----------
            _labelW = ScaleHud(HUD_LABEL_WIDTH_FIXED)
            Return
        End If

        ' ----------- Auto width (initial) -----------
        If _labelW <= 0 Then
            Dim maxw As Integer = 0
            For i As Integer = 0 To Globals.LVW_COL_NAMES.Length - 1
                ' The widest header text, measured with no padding, plus 6 scaled units becomes
                ' the label column width.
                Dim sz = TextRenderer.MeasureText(Globals.LVW_COL_NAMES(i), pnlHUD.Font, New Size(Integer.MaxValue, Integer.MaxValue), TextFormatFlags.NoPadding)
                If sz.Width > maxw Then maxw = sz.Width
            Next
            _labelW = maxw + ScaleHud(6)

            ' Row spacing is raised to at least the font height plus 2 scaled units so that rows
            ' do not overlap.
            If _vGap < pnlHUD.Font.Height + ScaleHud(2) Then
                _vGap = pnlHUD.Font.Height + ScaleHud(2)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Values are painted on every paint. Header labels are drawn only when HUD_WIDTH_INDEX is
    ''' nonzero, in which case xValue is already pushed right by _labelW.
    ''' </summary>
    Private Sub pnlHUD_Paint(sender As Object, e As PaintEventArgs) Handles pnlHUD.Paint

        DrawHudPanel(e.Graphics)

        '---- fixed or auto ------
        If HUD_WIDTH_INDEX <> 0 Then
            DrawHudLabel(e.Graphics)
        End If

    End Sub

    Private Sub DrawHudLabel(g As Graphics)

        g.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
        Dim y As Integer = _hudTop

        Using textBrush As New SolidBrush(_hudTextColor)
            For i As Integer = 1 To Globals.LVW_COL_NAMES.Length - 1
                ' Drawing stops once the next row would pass the panel's bottom edge. Index 0 is
                ' skipped, as in DrawHudPanel, so labels and values share rows.
                If y + _vGap > pnlHUD.ClientSize.Height Then Exit Sub
                Dim full As String = Globals.LVW_COL_NAMES(i)
                Dim headerText = full
                ' The first parenthesised part is removed, so "Speed (km/h)" is labelled Speed.
                Dim m As Match = Regex.Match(full, "\(.*?\)")
                If m.Success Then
                    headerText = full.Replace(m.Value, "").Trim()
                End If
                ' Draw only the header name (no value)
                g.DrawString(headerText, pnlHUD.Font, textBrush, _hudLeft, y)
                y += _vGap
            Next
        End Using

    End Sub

    Private Sub DrawHudPanel(g As Graphics)

        '====== background painting ======
        Using b As New SolidBrush(Color.FromArgb(Globals.MAP_ALPHA, Globals.MAP_TRANSPARENT_COLOR))
            ' The background uses Globals.MAP_ALPHA as alpha over MAP_TRANSPARENT_COLOR and is
            ' repainted in full each time.
            g.FillRectangle(b, pnlHUD.ClientRectangle)
        End Using

        '====== label width (flexible even if data null) ======
        EnsureLabelWidth(False)

        '====== panel　text paint ======
        Dim y As Integer
        ' Because EnsureLabelWidth(False) above runs on every paint, _labelW is set back to the
        ' fixed width even after an auto measurement.
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
        y = _hudTop

        Using textBrush As New SolidBrush(_hudTextColor)
            For i As Integer = 1 To Globals.LVW_COL_NAMES.Length - 1

                If y + _vGap > pnlHUD.ClientSize.Height Then Exit Sub

                Dim full As String = Globals.LVW_COL_NAMES(i)
                Dim headerText = full
                Dim unitText = ""

                ' Extract text inside parentheses
                Dim m As Match = Regex.Match(full, "\(.*?\)")
                If m.Success Then
                    headerText = full.Replace(m.Value, "").Trim()
                    ' For "Distance (m)", headerText is Distance and unitText is " m".
                    unitText = " " & m.Value.Trim("("c, ")"c)
                End If

                ' Get the corresponding value from MapHUD_Update data
                Dim valueText As String = ""
                If _hudTexts IsNot Nothing AndAlso i < _hudTexts.Length Then
                    valueText = _hudTexts(i)
                End If

                ' Add unit text if value is not empty
                If valueText <> "" Then
                    valueText &= unitText
                    ' If the header indicates distance, calculate km
                    If headerText.Equals("Distance", StringComparison.OrdinalIgnoreCase) Then
                        Dim dVal As Double
                        Dim parts = valueText.Split(" "c)
                        ' The number before the first space is parsed with the current culture, so
                        ' value 1500 with unit m becomes "1500 m (1.50 km)".
                        If parts.Length > 0 AndAlso Double.TryParse(parts(0), dVal) Then
                            valueText &= " (" & (dVal / 1000).ToString("F2") & " km)"
                        End If
                    End If
                End If

                ' Draw the value text
                g.DrawString(valueText, pnlHUD.Font, textBrush, xValue, y)
                y += _vGap
            Next
        End Using

    End Sub

    Public Sub MapHUD_SetLayout(leftX As Integer,
                            topY As Integer,
                            vGap As Integer,
                            hGap As Integer)
        ' Negative inputs are clamped to 0 and vGap to at least 1. ApplyDpiLayout then rescales
        ' and resizes the control.
        _hudLeftBase = Math.Max(0, leftX)
        _hudTopBase = Math.Max(0, topY)
        _vGapBase = Math.Max(1, vGap)
        _hGapBase = Math.Max(0, hGap)

        ApplyDpiLayout()

        pnlHUD.Invalidate()
    End Sub

    Public Sub MapHUD_ResetLabelWidth()
        ' Zeroing the width lets the next auto-mode EnsureLabelWidth call measure again.
        _labelW = 0
        pnlHUD.Invalidate()
    End Sub

    Private Sub EnableNoFlicker(p As Panel)
        ' DoubleBuffered is a protected member, so reflection sets it on the existing Panel
        ' instance. If the property is not found, nothing changes.
        Dim prop = GetType(Panel).GetProperty(
        "DoubleBuffered",
        Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        If prop IsNot Nothing Then prop.SetValue(p, True, Nothing)
    End Sub

    ' ★ DPI に合わせた 1 点だけのスケール関数
    Private Function ScaleHud(value As Integer) As Integer
        ' frmMap 上の MapHUD は GMapControl の子なので、この設計で OK
        Return DpiScaleModule.ScaleHeightByCurrentDpi(value, Me, HUD_DESIGN_DPI, 96)
    End Function

    Private Function GetHudWidth(index As Integer) As Integer

        '-----------------------
        '   list for HUD
        '       0:テキストの次の項目の左端（key）をそろえる
        '       1:パネルの幅を揃える
        '-------------------------------
        Dim labelwTmp As Integer
        Dim ctrlwTmp As Integer

        ' Mode 0 returns the control width minus the label width, 397 - 120 = 277 design units
        ' before scaling. Every other mode returns the full 397.
        labelwTmp = ScaleHud(HUD_LABEL_WIDTH_FIXED)
        ctrlwTmp = ScaleHud(HUD_CTRL_WIDTH_FIXED)

        Select Case index
            Case 0
                Return ctrlwTmp - labelwTmp
            Case Else
                Return ctrlwTmp
        End Select

    End Function

    Private Sub ApplyDpiLayout()

        ' ---- スケール適用位置＆サイズ（pnlHUD の中で使う） ----
        _hudLeft = ScaleHud(_hudLeftBase)
        _hudTop = ScaleHud(_hudTopBase)
        ' The row gap is the larger of the scaled base gap and the font height plus 2, so a large
        ' font never makes rows overlap.
        _vGap = Math.Max(pnlHUD.Font.Height + ScaleHud(2),
                     ScaleHud(_vGapBase)
                     )
        _hGap = ScaleHud(_hGapBase)

        ' ---- 横幅キャッシュをリセット（DPI変化に対応）----
        _labelW = 0
        ' Zeroing _labelW and then calling EnsureLabelWidth(False) sets the fixed label width for
        ' the current DPI.
        EnsureLabelWidth(False)  ' 実際の測定を行う（Fixed / Auto

        '幅と高さを同時決定 ★
        Dim w As Integer = GetHudWidth(Me.HUD_WIDTH_INDEX)
        ' The height fits LVW_COL_NAMES.Length - 1 rows, the same rows painted from index 1, with
        ' _hudTop used as both top and bottom margin. For example, top 10, gap 26 and 8 names give
        ' 10 + 182 + 10 = 202.
        Dim h As Integer = _hudTop + _vGap * (Globals.LVW_COL_NAMES.Length - 1) + _hudTop
        Me.ClientSize = New Size(w, h)

        'fixedかオートかで処理を変更
        If HUD_WIDTH_INDEX = 0 Then
            ' Without labels, values start at the left margin; with labels, they start after the
            ' label column.
            xValue = _hudLeft + _hGap
        Else
            xValue = _hudLeft + _labelW + _hGap
        End If

    End Sub

    Private Sub pnlHUD_Click(sender As Object, e As EventArgs) Handles pnlHUD.Click
        ToggleHudWidth()
    End Sub

    Private Sub ToggleHudWidth()

        'fixedとオートを交換する
        Me.HUD_WIDTH_INDEX = Me.HUD_WIDTH_INDEX Xor 1

        ' Xor 1 above flips the mode between 0 and 1. Only the width changes; the height is kept.
        Dim w As Integer = GetHudWidth(HUD_WIDTH_INDEX)
        Me.ClientSize = New Size(w, Me.ClientSize.Height)

        '初期表示の幅を決定
        If HUD_WIDTH_INDEX = 0 Then     '固定（=0)
            xValue = _hudLeft + _hGap
        Else
            xValue = _hudLeft + _labelW + _hGap
        End If

        '親にいるならHUDパネルの位置を再設定
        If Not target Is Nothing Then
            ' The width changed, so right, top and bottom placements must be recomputed from the
            ' new Me.Width.
            SetPanelSide(target, _currentPanelPos)
        End If

        '再描画
        pnlHUD.Refresh()

    End Sub

    '--- hud panel の必要要素をすべて配置
    Private Sub MapHUD_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The layout is recomputed on Load as well as in MapHUD_Init, using the DPI known at that
        ' point.
        ApplyDpiLayout()
    End Sub

End Class
