' Draws a semi-transparent panel of text rows on top of a GMapControl, to which InitHUD adds it as
' a child control. The constructor stores style values and clamps counts and alphas, and
' TextHUD_Update replaces the row texts and repaints. ApplyDpiLayout rebuilds the font, margins,
' line height and client size for a DPI. It runs on load, on attach, on row-count change, and
' after each text update when auto-resize is on. Painting fills the background, draws the border,
' then draws rows from the top until one would cross the bottom margin.
Imports GMap.NET
Imports GMap.NET.WindowsForms
Imports GMap.NET.WindowsForms.Markers
Imports System.Drawing.Drawing2D

Public Class TextHUD
	''' <summary>
	''' Base margins and gaps are given at this DPI and scaled from it.
	''' </summary>
	Private Const HUD_DESIGN_DPI As Integer = 192
    Private target As GMapControl

    ''' <summary>
    ''' Base values stay fixed; the scaled copies below are overwritten by ApplyDpiLayout.
    ''' </summary>
    Private _hudLeftBase As Integer = PANEL_POS2_LEFT
    Private _hudTopBase As Integer = PANEL_POS2_LEFT
    Private _hudBottomBase As Integer = 5
    Private _vGapBase As Integer = 26
    Private _hGapBase As Integer = 0

    Private _hudLeft As Integer = PANEL_POS2_TOP
    Private _hudTop As Integer = PANEL_POS2_TOP
    Private _hudBottom As Integer = PANEL_POS2_TOP
    Private _vGap As Integer = 26
    Private _hGap As Integer = 0
    Private _cols As Integer = 1
    Private _rows As Integer = 1
    Private _hudFont As Font
    ''' <summary>
    ''' DPI at construction, treated as the DPI the supplied font size refers to.
    ''' </summary>
    Private _hudFontBaseDpi As Integer = 96
    ''' <summary>
    ''' Font created by ApplyDpiFont and disposed there when replaced; the caller's _hudFont is not
    ''' disposed by that method.
    ''' </summary>
    Private _dpiFont As Font

    Private _panelColor As Color = Color.White
    Private _textColor As Color = Color.Black
    Private _panelAlpha As Integer = 160


    Private _borderWidth As Integer = 0
    Private _borderColor As Color = Color.Black
    Private _borderAlpha As Integer = 255
    Private _autoResizeByText As Boolean = False

    ''' <summary>
    ''' Vertical step per row: the larger of the scaled gap and the font height.
    ''' </summary>
    Private _lineH As Integer = 26
    Private _hudTexts() As String = Array.Empty(Of String)

    Public Const PANEL_POS1_LEFT_TOP As Integer = 0
    Public Const PANEL_POS1_LEFT_BOTTOM As Integer = 1
    Public Const PANEL_POS1_RIGHT_TOP As Integer = 2
    Public Const PANEL_POS1_RIGHT_BOTTOM As Integer = 3

    Public Const PANEL_POS2_TOP As Integer = 10
    Public Const PANEL_POS2_BOTTOM As Integer = 11
    Public Const PANEL_POS2_LEFT As Integer = 12
    Public Const PANEL_POS2_RIGHT As Integer = 13

    Public Sub New(ByVal cols As Integer, ByVal rows As Integer, ByVal hudFont As Font,
				   ByVal panelColor As Color, ByVal textColor As Color, ByVal panelAlpha As Integer,
				   ByVal borderWidth As Integer, ByVal borderColor As Color, ByVal borderAlpha As Integer,
				   ByVal autoResizeByText As Boolean)
        InitializeComponent()

		' Read before AutoScaleMode is changed.
		_hudFontBaseDpi = GetDeviceDpi(Me)
		If _hudFontBaseDpi <= 0 Then
			_hudFontBaseDpi = 96
		End If
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
		_cols = Math.Max(1, cols)
        _rows = Math.Max(1, rows)
        If hudFont Is Nothing = False Then
			_hudFont = hudFont
		Else
			_hudFont = New Font("Consolas", 9, FontStyle.Regular, GraphicsUnit.Point)
		End If
		_panelColor = panelColor
		_textColor = textColor
        _panelAlpha = Math.Max(0, Math.Min(255, panelAlpha))
        _borderWidth = Math.Max(0, borderWidth)
        _borderColor = borderColor
        _borderAlpha = Math.Max(0, Math.Min(255, borderAlpha))
        _autoResizeByText = autoResizeByText

        ' Starting font; ApplyDpiFont replaces it with a DPI-scaled copy.
        Font = _hudFont
        BackColor = Color.Transparent

        DoubleBuffered = True
		SetStyle(ControlStyles.UserPaint, True)
		SetStyle(ControlStyles.AllPaintingInWmPaint, True)
		SetStyle(ControlStyles.OptimizedDoubleBuffer, True)
		SetStyle(ControlStyles.ResizeRedraw, True)
		SetStyle(ControlStyles.SupportsTransparentBackColor, True)
        ' One slot per row; the control stays hidden until a caller shows it.
        _hudTexts = New String(_rows - 1) {}
        Visible = False
    End Sub
    Public Sub InitHUD(ByVal gmap As GMapControl)
        target = gmap
		Call CM.DumpFormDpiInfo(Me, "HUD")
		' Added only when not already a child of this map.
		If Me.Parent Is gmap = False Then gmap.Controls.Add(Me)
		ApplyDpiLayout(GetDeviceDpi(Me))
        MapHUD_Clear() : Visible = False
    End Sub

    Public Sub MapHUD_Clear()
		' An array of Nothing, which TextHUD_Update turns into empty rows.
		Dim lines(_rows - 1) As String
		TextHUD_Update(lines)
	End Sub

	Public Sub SetRowCount(ByVal rows As Integer)
		Dim n As Integer = Math.Max(1, rows)
		If _rows <> n Then
			_rows = n
			' ReDim without Preserve clears all existing row texts.
			ReDim _hudTexts(_rows - 1)
			ApplyDpiLayout(GetDeviceDpi(Me))
			Invalidate()
		End If
	End Sub

	''' <summary>
	''' Extra lines are ignored and missing or Nothing lines become empty. Example: 3 rows with 5
	''' lines shows the first three; with 1 line, rows 2 and 3 are blank.
	''' </summary>
	Public Sub TextHUD_Update(ByVal lines() As String)
        ReDim _hudTexts(_rows - 1)
        Dim i As Integer
        For i = 0 To _rows - 1
            _hudTexts(i) = ""
        Next
        If lines Is Nothing = False Then
            For i = 0 To Math.Min(_rows, lines.Length) - 1
                If lines(i) Is Nothing = False Then _hudTexts(i) = lines(i)
            Next
        End If
        ' Width depends on the longest text only in auto-resize mode, so only then is layout
        ' redone.
        If _autoResizeByText = True Then
            ApplyDpiLayout(GetDeviceDpi(Me))
        End If
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        DrawHudPanel(e.Graphics)
    End Sub

    Private Sub DrawHudPanel(ByVal g As Graphics)
		' Alpha comes from _panelAlpha, not from the color's own alpha.
		Dim panelFill As Color = Color.FromArgb(_panelAlpha, _panelColor.R, _panelColor.G, _panelColor.B)
		Using bgBrush As New SolidBrush(panelFill)
			g.FillRectangle(bgBrush, ClientRectangle)
		End Using
        If _borderWidth > 0 AndAlso _borderAlpha > 0 Then
            ' Insetting by half the pen width keeps the centered stroke inside the client.
            ' Example: width 4 draws at 2,2 with size W-4 by H-4, so the stroke covers 0 to W.
            Dim borderInset As Integer = _borderWidth \ 2
            Dim borderRect As New Rectangle(borderInset, borderInset, ClientSize.Width - _borderWidth, ClientSize.Height - _borderWidth)
            If borderRect.Width > 0 AndAlso borderRect.Height > 0 Then
                Dim borderColor As Color = Color.FromArgb(_borderAlpha, _borderColor.R, _borderColor.G, _borderColor.B)
                Using borderPen As New Pen(borderColor, _borderWidth)
                    g.DrawRectangle(borderPen, borderRect)
                End Using
            End If
        End If
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
        Dim x As Integer = _hudLeft + _hGap
        Dim y As Integer = _hudTop
        Dim bottomLimit As Integer = ClientSize.Height - _hudBottom
        Using textBrush As New SolidBrush(_textColor)
			For r As Integer = 0 To _rows - 1
				' A row that would cross the bottom margin and every row after it are not drawn.
				If y + _lineH > bottomLimit Then Exit For
				Dim line As String = ""
				If _hudTexts Is Nothing = False AndAlso r < _hudTexts.Length Then
					line = _hudTexts(r)
				End If
				g.DrawString(line, Font, textBrush, x, y)
				y += _lineH
			Next
		End Using
    End Sub

	Private Function ScaleHud(ByVal value As Integer, ByVal dpi As Integer) As Integer
        ' Scales a square size and keeps its height, turning one integer into one scaled integer.
        Return DpiScaleModule.ScaleSizeByDpi(New Size(value, value), dpi, HUD_DESIGN_DPI).Height
    End Function

	Private Sub ApplyDpiFont(ByVal dpi As Integer)
		If _hudFont Is Nothing = True Then Return
		Dim scaledSize As Single = DpiScaleModule.ScaleFontSizeByDpi(_hudFont.Size, dpi, _hudFontBaseDpi)
		' Skips recreating the font when size, name, style and unit already match.
		If Math.Abs(Font.Size - scaledSize) <= 0.01F AndAlso String.Equals(Font.Name, _hudFont.Name, StringComparison.Ordinal) Then
			If Font.Style = _hudFont.Style AndAlso Font.Unit = _hudFont.Unit Then
				Return
			End If
		End If
		Dim nextFont As Font = New Font(_hudFont.Name, scaledSize, _hudFont.Style, _hudFont.Unit, _hudFont.GdiCharSet)
		Dim oldFont As Font = _dpiFont
		' The new font is assigned before the old one is disposed, so the control never holds a
		' disposed font.
		Font = nextFont
		_dpiFont = nextFont
		If oldFont Is Nothing = False Then
			oldFont.Dispose()
		End If
	End Sub

	Public Sub ApplyDpiLayout(ByVal dpi As Integer)
		ApplyDpiFont(dpi)
		_hudLeft = ScaleHud(_hudLeftBase, dpi)
		_hudTop = ScaleHud(_hudTopBase, dpi)
		_hudBottom = ScaleHud(_hudBottomBase, dpi)
		_vGap = ScaleHud(_vGapBase, dpi)
		_hGap = ScaleHud(_hGapBase, dpi)
		' Measured as one line with no padding and no width limit, so only the text's own width
		' counts.
		Dim px As Size = TextRenderer.MeasureText(GetMeasureSampleText(), Font, New Size(Integer.MaxValue, Integer.MaxValue), TextFormatFlags.SingleLine Or TextFormatFlags.NoPadding)
		_lineH = Math.Max(_vGap, Font.Height)
		' The left margin is added twice, giving a right margin equal to the left.
		Dim w As Integer = _hudLeft + _hGap + px.Width + _hudLeft
		' Example: 3 rows at line height 26 give _hudTop + 78 + _hudBottom.
		Dim h As Integer = _hudTop + _lineH * _rows + _hudBottom
		ClientSize = New Size(w, h)
	End Sub

    Private Function GetMeasureSampleText() As String
        ' In fixed mode the width is that of _cols zeros, e.g. 20 zeros for 20 columns.
        Dim sample As String = New String("0"c, _cols)
        If _autoResizeByText = False Then Return sample

        ' Picks the row with the most characters, not the widest rendered one; all-empty rows fall
        ' back to "0".
        sample = ""
        If _hudTexts Is Nothing = False Then
            For i As Integer = 0 To _hudTexts.Length - 1
                If _hudTexts(i) Is Nothing = False AndAlso _hudTexts(i).Length > sample.Length Then
                    sample = _hudTexts(i)
                End If
            Next
        End If
        If sample.Length <= 0 Then sample = "0"
        Return sample
    End Function

    Private Sub TextHUD_Load(sender As Object, e As EventArgs) Handles MyBase.Load
		ApplyDpiLayout(GetDeviceDpi(Me))
	End Sub

End Class
