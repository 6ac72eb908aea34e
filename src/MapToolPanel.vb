''' <summary>
''' Overlays a small vertical tool strip on a GMap.NET map control: zoom in/out buttons, a zoom
''' readout, and optional centre, fit and refresh buttons that pass work to the host frmMap.
''' InitMapToolPanel must run first. It attaches the panel to the map, applies the translucent
''' colours and the license-mode rows, lays out the controls and subscribes the readout to zoom
''' changes. UpdatePanelLayout stacks the visible controls for a given DPI, rescaling button images
''' from cached originals and rebuilding the readout font only when needed. SetPanelSide re-runs
''' that layout, then positions and anchors the panel on the map.
''' </summary>
Public Class MapToolPanel
    Private target As GMap.NET.WindowsForms.GMapControl
    Private MapHost As frmMap

    ''' <summary>
    ''' Panel lengths used below are written for a 192 DPI screen and scaled from there to the
    ''' device DPI.
    ''' </summary>
    Private Const PANEL_DESIGN_DPI As Integer = 192
    Private Const PANEL_MARGIN As Integer = 12
    Private Const PANEL_ZOOM_FONT_NAME As String = "Lucida Console"
    Private Const PANEL_ZOOM_FONT_SIZE As Single = 9.0!

    ''' <summary>
    ''' Keyed by button Name. The first image seen for each button is copied here, so every rescale
    ''' starts from the original rather than from an already shrunk bitmap.
    ''' </summary>
    Private ReadOnly ButtonImageOrg As New Dictionary(Of String, Bitmap)
    ''' <summary>
    ''' Holds the bitmap currently shown on each button, so the next rescale can dispose it.
    ''' </summary>
    Private ReadOnly ButtonImageScaled As New Dictionary(Of String, Bitmap)
    ''' <summary>
    ''' The readout font this panel created. A ZoomFontAppliedDpi of 0 matches no real DPI, so the
    ''' first layout always builds the font.
    ''' </summary>
    Private ZoomDpiFont As Font = Nothing
    Private ZoomFontAppliedDpi As Integer = 0

    Public Sub New()
        InitializeComponent()
        AutoScaleMode = AutoScaleMode.Dpi
    End Sub
    Public Sub InitMapToolPanel(frm As frmMap, gmap As GMap.NET.WindowsForms.GMapControl)
        MapHost = frm
        target = gmap
        If Not Object.ReferenceEquals(Me.Parent, gmap) Then
            gmap.Controls.Add(Me)
        End If

        BackColor = Color.FromArgb(MAP_ALPHA, MAP_TRANSPARENT_COLOR)

        SetButtonTransparent(btnMCP_Up, MAP_TRANSPARENT_COLOR, MAP_ALPHA)
        SetButtonTransparent(btnMCP_Down, MAP_TRANSPARENT_COLOR, MAP_ALPHA)
        SetButtonTransparent(btnMCP_Ceneter, MAP_TRANSPARENT_COLOR, MAP_ALPHA)
        SetButtonTransparent(btnMCP_Adjust, MAP_TRANSPARENT_COLOR, MAP_ALPHA)
        SetButtonTransparent(btnMCP_Refresh, MAP_TRANSPARENT_COLOR, MAP_ALPHA)

        ' 初回 Show の前に無料版非表示を適用
        UiModeController.CtrlModeChangeExRows(CtrlTableEx, LicenseManager.LICENSE_MODE, Me, Nothing)
        ' Layout runs after the license-mode rows because UpdatePanelLayout skips hidden buttons;
        ' in the reverse order, buttons hidden afterwards would leave gaps.
        UpdatePanelLayout(GetDeviceDpi(Me))
        BringToFront()
        AddHandler gmap.OnMapZoomChanged, AddressOf ShowZoom
        ' Fills the readout once now, since the handler only updates it on later zoom changes.
        ShowZoom()
    End Sub

    ''' <summary>lblMCP_Zoom shows the map's zoom.</summary>
    Private Sub ShowZoom()
        ' CInt rounds to the nearest whole level and "00" pads to two digits, so 7 shows "07" and
        ' 12.6 shows "13".
        lblMCP_Zoom.Text = CInt(target.Zoom).ToString("00")
    End Sub

    ''' <summary>
    ''' alpha must lie between 0 and 255 or Color.FromArgb throws. The flat style with no border
    ''' lets the translucent BackColor show.
    ''' </summary>
    Public Sub SetButtonTransparent(btn As Button, color As Color, Optional alpha As Integer = 100)
        If btn Is Nothing Then Return

        ' --- 外観 ---
        btn.FlatStyle = FlatStyle.Flat
        btn.FlatAppearance.BorderSize = 0

        ' 各ボタンに MAP_ALPHA の透過色を適用
        btn.BackColor = Color.FromArgb(alpha, color)

        ' --- レイアウト ---
        btn.ForeColor = Color.Black
        btn.Padding = New Padding(0)
        btn.Margin = New Padding(0)
        btn.TextImageRelation = TextImageRelation.Overlay
        btn.ImageAlign = ContentAlignment.MiddleCenter

        btn.TextAlign = ContentAlignment.MiddleCenter
        btn.UseVisualStyleBackColor = False   ' ← ここが重要（BackColorを優先）

    End Sub

    Private Function ScalePanel(value As Integer, dpi As Integer) As Integer
        ' Scales a square size and takes its height, turning one design length into device pixels.
        Return DpiScaleModule.ScaleSizeByDpi(New Size(value, value), dpi, PANEL_DESIGN_DPI).Height
    End Function

    Private Sub UpdatePanelLayout(dpi As Integer)
        Dim margin = ScalePanel(6, dpi)
        Dim topPadding = ScalePanel(3, dpi)
        Dim gap = ScalePanel(10, dpi)
        Dim buttonW = ScalePanel(40, dpi)
        Dim buttonH = ScalePanel(40, dpi)
        Dim imageW = ScalePanel(32, dpi)
        Dim imageH = ScalePanel(32, dpi)
        ' y is the top of the next control, and each placed row moves it down by its height plus
        ' the gap.
        Dim y = topPadding

        SuspendLayout()
        btnMCP_Up.Location = New Point(margin, y)
        btnMCP_Up.Size = New Size(buttonW, buttonH)
        FitButtonImage(btnMCP_Up, imageW, imageH)
        y += buttonH + gap

        btnMCP_Down.Location = New Point(margin, y)
        btnMCP_Down.Size = New Size(buttonW, buttonH)
        FitButtonImage(btnMCP_Down, imageW, imageH)
        y += buttonH + gap

        lblMCP_Zoom.Location = New Point(margin, y)
        lblMCP_Zoom.Size = New Size(buttonW, buttonH)
        lblMCP_Zoom.TextAlign = ContentAlignment.MiddleCenter
        Dim scaledZoomFontSize = DpiScaleModule.ScaleFontSizeByDpi(PANEL_ZOOM_FONT_SIZE, dpi, PANEL_DESIGN_DPI)
        ' A new Font is built only when the DPI changed or the label's font no longer matches the
        ' wanted face, size, style and unit. Repeated layouts at the same DPI therefore allocate
        ' nothing.
        If ZoomFontAppliedDpi <> dpi _
            OrElse Math.Abs(lblMCP_Zoom.Font.Size - scaledZoomFontSize) > 0.0001F _
            OrElse lblMCP_Zoom.Font.Name <> PANEL_ZOOM_FONT_NAME _
            OrElse lblMCP_Zoom.Font.Style <> FontStyle.Regular _
            OrElse lblMCP_Zoom.Font.Unit <> GraphicsUnit.Point Then
            Dim scaledZoomFont As New Font(PANEL_ZOOM_FONT_NAME, scaledZoomFontSize, FontStyle.Regular, GraphicsUnit.Point)
            Dim oldZoomFont = ZoomDpiFont
            ' The label switches to the new font before the old one is disposed, so it never draws
            ' with a disposed font. Only fonts created here are disposed, never the designer's
            ' original.
            lblMCP_Zoom.Font = scaledZoomFont
            ZoomDpiFont = scaledZoomFont
            ZoomFontAppliedDpi = dpi

            If Not oldZoomFont Is Nothing Then
                oldZoomFont.Dispose()
            End If
        End If
        lblMCP_Zoom.Invalidate()
        y += buttonH + gap

        ' A hidden button is skipped without moving y, so it leaves no gap.
        If btnMCP_Ceneter.Visible Then
            btnMCP_Ceneter.Location = New Point(margin, y)
            btnMCP_Ceneter.Size = New Size(buttonW, buttonH)
            FitButtonImage(btnMCP_Ceneter, imageW, imageH)
            y += buttonH + gap
        End If

        If btnMCP_Adjust.Visible Then
            btnMCP_Adjust.Location = New Point(margin, y)
            btnMCP_Adjust.Size = New Size(buttonW, buttonH)
            FitButtonImage(btnMCP_Adjust, imageW, imageH)
            y += buttonH + gap
        End If

        If btnMCP_Refresh.Visible Then
            btnMCP_Refresh.Location = New Point(margin, y)
            btnMCP_Refresh.Size = New Size(buttonW, buttonH)
            FitButtonImage(btnMCP_Refresh, imageW, imageH)
            y += buttonH + gap
        End If

        ' Removes the trailing gap and adds bottom padding equal to the top. With the unscaled
        ' design values and all five rows shown, y ends at 3 + 5 × 50 = 253, giving a panel 6 + 40
        ' + 6 = 52 wide and 253 − 10 + 3 = 246 high.
        Size = New Size(margin + buttonW + margin, y - gap + topPadding)
        ' No layout pass is forced, since every position was set explicitly above.
        ResumeLayout(False)
    End Sub

    Private Sub FitButtonImage(btn As Button, maxW As Integer, maxH As Integer)
        If btn Is Nothing OrElse btn.Image Is Nothing OrElse maxW <= 0 OrElse maxH <= 0 Then Return

        If Not ButtonImageOrg.ContainsKey(btn.Name) Then
            ButtonImageOrg.Add(btn.Name, New Bitmap(btn.Image))
        End If

        If ButtonImageScaled.ContainsKey(btn.Name) Then
            Dim old = ButtonImageScaled(btn.Name)
            If Not old Is Nothing Then
                old.Dispose()
            End If
            ButtonImageScaled.Remove(btn.Name)
        End If

        Dim src As Bitmap = ButtonImageOrg(btn.Name)
        ' The smaller of the two ratios keeps the aspect ratio; a 64×48 image in a 32×32 box
        ' scales by 0.5 to 32×24.
        Dim scale = Math.Min(CDbl(maxW) / src.Width, CDbl(maxH) / src.Height)
        If scale <= 0 Then Return

        ' Keeps at least one pixel each way, so a very thin image still yields a valid Bitmap.
        Dim newW = Math.Max(1, CInt(src.Width * scale))
        Dim newH = Math.Max(1, CInt(src.Height * scale))
        Dim bmp As New Bitmap(newW, newH)

        Using g As Graphics = Graphics.FromImage(bmp)
            g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            g.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
            g.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
            g.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
            ' Clearing to transparent keeps any area the image doesn't cover see-through over the
            ' translucent button.
            g.Clear(Color.Transparent)
            g.DrawImage(src, New Rectangle(0, 0, newW, newH))
        End Using

        ButtonImageScaled.Add(btn.Name, bmp)
        btn.Image = bmp
    End Sub

    Private Sub btnMCP_Up_Click(sender As Object, e As EventArgs) Handles btnMCP_Up.Click
        ZoomIn()
    End Sub

    Private Sub btnMCP_Down_Click(sender As Object, e As EventArgs) Handles btnMCP_Down.Click
        ZoomOut()
    End Sub

    Private Sub btnMCP_Adjust_Click(sender As Object, e As EventArgs) Handles btnMCP_Adjust.Click
        MapHost.AdjustMapView(MapHost.GMC, True)
    End Sub

    Private Sub btnMCP_Refresh_Click(sender As Object, e As EventArgs) Handles btnMCP_Refresh.Click
        MapHost.RefreshMap()
    End Sub

    Private Sub btnMCP_Ceneter_Click(sender As Object, e As EventArgs) Handles btnMCP_Ceneter.Click
        MapHost.CenterMapListView()
    End Sub

    Public Sub SetPanelSide(gmap As GMap.NET.WindowsForms.GMapControl, pos As Integer)
        Dim margin = ScalePanel(PANEL_MARGIN, GetDeviceDpi(Me))
        ' Layout runs first so that Width and Height are current before the position is computed
        ' from them.
        UpdatePanelLayout(GetDeviceDpi(Me))
        Select Case pos
            Case PANEL_POS_RIGHT
                Anchor = AnchorStyles.Top Or AnchorStyles.Right
                ' A map 800 wide, a panel 52 wide and a margin of 12 put Left at 736. The right
                ' anchor keeps that distance when the map resizes.
                Left = gmap.Width - Width - margin
                Top = margin
            Case PANEL_POS_LEFT
                Anchor = AnchorStyles.Top Or AnchorStyles.Left
                Left = margin
                Top = margin
            Case PANEL_POS_TOP
                ' With neither a left nor a right anchor, the panel stays centred as the map width
                ' changes; \ is integer division.
                Anchor = AnchorStyles.Top
                Left = (gmap.Width - Width) \ 2
                Top = margin
            Case PANEL_POS_BOTTOM
                Anchor = AnchorStyles.Bottom
                Left = (gmap.Width - Width) \ 2
                Top = gmap.Height - Height - margin
            Case PANEL_POS_CUSTOM
                Anchor = AnchorStyles.Top Or AnchorStyles.Left
                Location = New Point(ScalePanel(50, GetDeviceDpi(Me)), ScalePanel(50, GetDeviceDpi(Me)))
            ' Any unrecognised position falls back to the right-hand placement.
            Case Else
                Anchor = AnchorStyles.Top Or AnchorStyles.Right
                Left = gmap.Width - Width - margin
                Top = margin
        End Select
        BringToFront()
    End Sub

    ''' <summary>
    ''' Recomputes sizes for a new DPI without changing Location or Anchor; call SetPanelSide to
    ''' re-place the panel.
    ''' </summary>
    Public Sub RefreshPanelLayout(dpi As Integer)
        UpdatePanelLayout(dpi)
    End Sub

    Public Const PANEL_POS_LEFT As Integer = 0
    Public Const PANEL_POS_RIGHT As Integer = 1
    Public Const PANEL_POS_TOP As Integer = 2
    Public Const PANEL_POS_BOTTOM As Integer = 3
    Public Const PANEL_POS_CUSTOM As Integer = 9

    ''' <summary>
    ''' These rows are passed to UiModeController.CtrlModeChangeExRows in InitMapToolPanel;
    ''' btnMCP_Down and lblMCP_Zoom have no row.
    ''' </summary>
    Private Shared ReadOnly CtrlTableEx As UiModeController.T_CTRLTBL_EX() = {
        New UiModeController.T_CTRLTBL_EX(-1, "btnMCP_Up", Nothing, 1, 1, Nothing, 1, 1),
        New UiModeController.T_CTRLTBL_EX(-1, "btnMCP_Ceneter", Nothing, 1, 1, Nothing, 1, 2),
        New UiModeController.T_CTRLTBL_EX(-1, "btnMCP_Adjust", Nothing, 1, 1, Nothing, -1, 2),
        New UiModeController.T_CTRLTBL_EX(-1, "btnMCP_Refresh", Nothing, 1, 1, Nothing, -1, 1)
    }

    Public Sub ZoomIn()
        If target Is Nothing Then Return
        ' Clamps to MaxZoom and rounds to a whole level, so 12.4 steps to 13, and at the maximum
        ' the zoom stays put.
        Dim z = CInt(Math.Min(target.MaxZoom, target.Zoom + 1))
        target.Zoom = z
    End Sub

    Public Sub ZoomOut()
        If target Is Nothing Then Return
        ' Works like ZoomIn but clamps to MinZoom.
        Dim z = CInt(Math.Max(target.MinZoom, target.Zoom - 1))
        target.Zoom = z
    End Sub
End Class
