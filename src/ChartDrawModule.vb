' Draws GPX route charts and ghost-comparison charts on WinForms Chart controls, and shows cursor
' lines on them. A chart kind is an integer that selects a display row from CHART_ITEM_TABLE and a
' style row from m_ChartDefs, plus the per-point value to plot. Each draw call first rebuilds the
' chart through PrepareChartBase, then scales fonts with ApplyChartDpi, then adds series and sets
' axis limits. DPI scaling keeps a base DPI per chart in a weak table, filled on first use. Cursor
' methods reuse strip lines on the first chart area, so they work only after a draw call has
' created that area.
Option Strict On
Option Explicit On

Imports System.Runtime.CompilerServices
Imports System.Windows.Forms.DataVisualization.Charting

Public Module ChartDrawModule

	''' <summary>
	''' One selectable chart item: its kind, a key string matched case-insensitively by
	''' FindChartKindByKey, display text and a license level; the level is stored here but not read
	''' in this module.
	''' </summary>
	Public Structure T_CHART_ITEM_DEF
		Public Kind As Integer
		Public Key As String
		Public Text As String
		Public LicenseLevel As Integer

		Public Sub New(kind As Integer, key As String, text As String, licenseLevel As Integer)
			Me.Kind = kind
			Me.Key = key
			Me.Text = text
			Me.LicenseLevel = licenseLevel
		End Sub
	End Structure

	''' <summary>
	''' The kind values double as the Kind fields in CHART_ITEM_TABLE and m_ChartDefs; lookups match
	''' on Kind, not on array position.
	''' </summary>
	Public Const CHART_KIND_ELEVATION As Integer = 0
	Public Const CHART_KIND_SPEED As Integer = 1
	Public Const CHART_KIND_SLOPE As Integer = 2
	Public Const CHART_KIND_HR As Integer = 3
	Public Const CHART_KIND_CADENCE As Integer = 4
	Public Const CHART_KIND_POWER As Integer = 5
	Public Const CHART_KIND_AIRTEMP As Integer = 6

	Public Const CHART_SLOT1_DEFAULT_KIND As Integer = CHART_KIND_ELEVATION
	Public Const CHART_SLOT2_DEFAULT_KIND As Integer = CHART_KIND_SPEED
	Public Const CHART_SLOT3_DEFAULT_KIND As Integer = CHART_KIND_SLOPE

	''' <summary>
	''' Per-kind drawing style. When UseYRange is True the Y axis is fixed to YMin..YMax and plotted
	''' values are clamped to that range; otherwise the axis is derived from the data.
	''' </summary>
	Public Structure T_CHART_DEF
		Public Kind As Integer
		Public SeriesName As String
		Public AxisXTitle As String
		Public AxisYTitle As String
		Public UseYRange As Boolean
		Public YMin As Double
		Public YMax As Double
		Public LineColor As Color
		Public FillColor As Color
	End Structure

	' ==============================================================
	'  GPX チャート項目テーブル
	'  - Elevation / Speed / Slope / HR / ...
	'  - 表示順を 1ヶ所で制御する
	'  - 後でラジオボタン順を変えるときも、ここを見れば分かる
	'  - ライセンスレベルをここで一元管理する
	' ==============================================================
	Public ReadOnly CHART_ITEM_TABLE As T_CHART_ITEM_DEF() = {
		New T_CHART_ITEM_DEF(CHART_KIND_ELEVATION, "ELEVATION", "Elevation", 1),
		New T_CHART_ITEM_DEF(CHART_KIND_SPEED, "SPEED", "Speed", 2),
		New T_CHART_ITEM_DEF(CHART_KIND_SLOPE, "SLOPE", "Slope", 2),
		New T_CHART_ITEM_DEF(CHART_KIND_HR, "HEART_RATE", "Heart Rate", 2),
		New T_CHART_ITEM_DEF(CHART_KIND_CADENCE, "CADENCE", "Cadence", 2),
		New T_CHART_ITEM_DEF(CHART_KIND_POWER, "POWER", "Power", 2),
		New T_CHART_ITEM_DEF(CHART_KIND_AIRTEMP, "AIR_TEMP", "Air Temp", 2)
	}

	''' <summary>
	''' Elevation spans narrower than this many metres are widened around their centre in
	''' DrawSingleAxisChart so that small changes are not magnified.
	''' </summary>
	Private Const ELEVATION_CHART_MIN_Y_RANGE_M As Double = 10.0R
	''' <summary>
	''' Fraction of the data span added above the maximum on auto-scaled charts; for example a span
	''' of 20 to 40 adds 1.0 and puts the top of the axis at 41.
	''' </summary>
	Private Const CHART_Y_HEADROOM_RATIO As Double = 0.05R
	Private Const CHART_AXIS_FONT_NAME As String = "MS UI Gothic"
	Private Const CHART_AXIS_FONT_SIZE As Single = 8.0F
	''' <summary>
	''' Base size for cursor strip-line text before DPI scaling in GetChartCursorFontSize.
	''' </summary>
	Private Const CHART_CURSOR_FONT_SIZE As Single = 8.0F
	''' <summary>
	''' Records the first DPI seen for each chart. ConditionalWeakTable does not keep a disposed
	''' chart alive, and its value type must be a class, which is why T_CHART_DPI_STATE is a class.
	''' </summary>
	Private ReadOnly m_ChartDpiState As New ConditionalWeakTable(Of Chart, T_CHART_DPI_STATE)
	''' <summary>
	''' Built once when the module initialises; GetChartDef searches it by Kind.
	''' </summary>
	Private ReadOnly m_ChartDefs As T_CHART_DEF() = BuildChartDefs()

	''' <summary>
	''' Linear search that returns the first row with a matching kind. itemDef is left unchanged
	''' when nothing matches, so callers should only read it after a True result.
	''' </summary>
	Public Function FindChartItemDef(chartKind As Integer, ByRef itemDef As T_CHART_ITEM_DEF) As Boolean
		Dim i As Integer

		For i = 0 To CHART_ITEM_TABLE.Length - 1
			If CHART_ITEM_TABLE(i).Kind = chartKind Then
				itemDef = CHART_ITEM_TABLE(i)
				Return True
			End If
		Next

		Return False
	End Function

	''' <summary>
	''' A Nothing key or a key that matches no row returns defaultKind. The match ignores case, so
	''' "heart_rate" returns CHART_KIND_HR (3).
	''' </summary>
	Public Function FindChartKindByKey(key As String, defaultKind As Integer) As Integer
		Dim i As Integer

		If key Is Nothing Then
			Return defaultKind
		End If

		For i = 0 To CHART_ITEM_TABLE.Length - 1
			If String.Equals(CHART_ITEM_TABLE(i).Key, key, StringComparison.OrdinalIgnoreCase) Then
				Return CHART_ITEM_TABLE(i).Kind
			End If
		Next

		Return defaultKind
	End Function

	''' <summary>
	''' Unknown kinds fall back to the elevation key, the same fallback GetChartDef uses for styles.
	''' </summary>
	Public Function GetChartItemKey(chartKind As Integer) As String
		Dim itemDef As New T_CHART_ITEM_DEF

		If FindChartItemDef(chartKind, itemDef) Then
			Return itemDef.Key
		End If

		Return "ELEVATION"
	End Function

	Public Function GetChartItemText(chartKind As Integer) As String
		Dim itemDef As New T_CHART_ITEM_DEF

		If FindChartItemDef(chartKind, itemDef) Then
			Return itemDef.Text
		End If

		Return "Elevation"
	End Function

	''' <summary>
	''' Only the slope kind receives the min/max range and the smoothing distance; for every other
	''' kind these arguments are ignored and the style table decides the Y range.
	''' </summary>
	Public Sub DrawGpxChart(points As List(Of GpxPoint), chart As Chart, chartKind As Integer, slopeMin As Double, slopeMax As Double, slopeSmoothDistanceM As Double)
		If chartKind = CHART_KIND_SLOPE Then
			DrawSingleAxisChart(points, chart, chartKind, CType(slopeMin, Double?), CType(slopeMax, Double?), slopeSmoothDistanceM)
		Else
			DrawSingleAxisChart(points, chart, chartKind, Nothing, Nothing)
		End If
	End Sub

	''' <summary>
	''' Returns the value plotted at one point, or NaN for a Nothing list, an out-of-range index or
	''' a Nothing point. The NaN makes FormatGpxChartValue return an empty string. Slope goes
	''' through the same smoothing window as the chart, so a cursor reading matches the drawn line.
	''' </summary>
	Public Function GetGpxChartValueAt(points As List(Of GpxPoint), index As Integer, chartKind As Integer, slopeSmoothDistanceM As Double) As Double
		If points Is Nothing Then
			Return Double.NaN
		End If

		If (index < 0) OrElse (index >= points.Count) Then
			Return Double.NaN
		End If

		If points(index) Is Nothing Then
			Return Double.NaN
		End If

		If chartKind = CHART_KIND_SLOPE Then
			Return GetSlopeChartValueAt(points, index, slopeSmoothDistanceM)
		Else
			Return GetChartValue(points(index), chartKind)
		End If
	End Function

	''' <summary>
	''' NaN and infinity give an empty string, so a missing reading shows no label. Heart rate is
	''' rounded to a whole number with CInt; unknown kinds use the general invariant format with no
	''' unit.
	''' </summary>
	Public Function FormatGpxChartValue(chartKind As Integer, value As Double) As String
		If (Double.IsNaN(value) = True) OrElse (Double.IsInfinity(value) = True) Then
			Return String.Empty
		End If
		Select Case chartKind
			Case CHART_KIND_ELEVATION
				Return value.ToString("F2", Global.System.Globalization.CultureInfo.InvariantCulture) & " m"
			Case CHART_KIND_SPEED
				Return value.ToString("F2", Global.System.Globalization.CultureInfo.InvariantCulture) & " km/h"
			Case CHART_KIND_SLOPE
				Return value.ToString("F2", Global.System.Globalization.CultureInfo.InvariantCulture) & " %"
			Case CHART_KIND_HR
				Return CInt(value).ToString(Global.System.Globalization.CultureInfo.InvariantCulture) & " bpm"
			Case CHART_KIND_CADENCE
				Return value.ToString("F2", Global.System.Globalization.CultureInfo.InvariantCulture) & " rpm"
			Case CHART_KIND_POWER
				Return value.ToString("F2", Global.System.Globalization.CultureInfo.InvariantCulture) & " W"
			Case CHART_KIND_AIRTEMP
				Return value.ToString("F2", Global.System.Globalization.CultureInfo.InvariantCulture) & " C"
			Case Else
				Return value.ToString(Global.System.Globalization.CultureInfo.InvariantCulture)
		End Select
	End Function

	''' <summary>
	''' InitializeChartDpi runs before PrepareChartBase so the chart's first DPI is recorded as its
	''' base; PrepareChartBase then removes all series, areas and legends before fonts are scaled.
	''' </summary>
	Public Sub setup_chart_common(chart As Chart)
		If chart Is Nothing = True Then
			Return
		End If

		InitializeChartDpi(chart)
		PrepareChartBase(chart)
		ApplyChartDpi(chart, GetDeviceDpi(chart))

	End Sub

	''' <summary>
	''' Elevation and speed pass no range override, so their axes come from the style table and the
	''' data.
	''' </summary>
	Public Sub DrawElevationChart(points As List(Of GpxPoint), chart As Chart)
		DrawSingleAxisChart(points, chart, CHART_KIND_ELEVATION, Nothing, Nothing)
	End Sub

	Public Sub DrawSpeedChart(points As List(Of GpxPoint), chart As Chart)
		DrawSingleAxisChart(points, chart, CHART_KIND_SPEED, Nothing, Nothing)
	End Sub

	''' <summary>
	''' The same call as DrawGpxChart with the slope kind; the defaults give the standard slope
	''' range and no smoothing.
	''' </summary>
	Public Sub DrawSlopeChart(points As List(Of GpxPoint), chart As Chart, Optional slopeMin As Double = DEFAULT_SLOPE_CHART_MIN, Optional slopeMax As Double = DEFAULT_SLOPE_CHART_MAX, Optional slopeSmoothDistanceM As Double = 0.0R)
		DrawSingleAxisChart(points, chart, CHART_KIND_SLOPE, CType(slopeMin, Double?), CType(slopeMax, Double?), slopeSmoothDistanceM)
	End Sub

	''' <summary>
	''' Unlike GetGpxChartValueAt, invalid input returns 0.0 here rather than NaN. With smoothing of
	''' zero or less the raw point slope is returned; otherwise the average of all slopes within
	''' half the smoothing distance of this point's distance.
	''' </summary>
	Public Function GetSlopeChartValueAt(points As List(Of GpxPoint), index As Integer, Optional slopeSmoothDistanceM As Double = 0.0R) As Double
		If points Is Nothing = True Then
			Return 0.0R
		End If
		If (index < 0) OrElse (index >= points.Count) = True Then
			Return 0.0R
		End If
		If points(index) Is Nothing = True Then
			Return 0.0R
		End If
		If slopeSmoothDistanceM <= 0.0R Then
			Return points(index).Slope
		End If
		Return CalcSlopeWindowAverage(points, points(index).Distance, slopeSmoothDistanceM, points(index).Slope)
	End Function

	''' <summary>
	''' Plots DDIF on the primary Y axis and TDIF on the secondary Y axis against either distance in
	''' km or elapsed seconds. An empty or Nothing row list leaves a configured but empty chart.
	''' </summary>
	Public Sub DrawGhostDiffChart(rows As List(Of T_GHOST_DIFF_CHART_POINT), chart As Chart, Optional xMode As Integer = GHOST_CHART_XMODE_DISTANCE)
		Dim ddifSeries As Series
		Dim tdifSeries As Series
		Dim row As T_GHOST_DIFF_CHART_POINT
		Dim xValue As Double
		Dim maxX As Double

		If chart Is Nothing Then
			Return
		End If

		PrepareChartBase(chart)
		ApplyChartDpi(chart, GetDeviceDpi(chart))

		' PrepareChartBase adds a legend; it is removed here, and both series are also hidden from
		' legends.
		chart.Legends.Clear()
		ConfigureGhostChartArea(chart, xMode)

		If rows Is Nothing OrElse rows.Count = 0 Then
			Return
		End If

		ddifSeries = CreateLineSeries("DDIF", Color.DarkOrange, AxisType.Primary)
		tdifSeries = CreateLineSeries("TDIF", Color.RoyalBlue, AxisType.Secondary)
		ddifSeries.IsVisibleInLegend = False
		tdifSeries.IsVisibleInLegend = False
		' maxX starts at 0, so the X axis always begins at 0 and negative X values never widen it;
		' with rows at 0.5, 1.2 and 3.8 km the axis runs from 0 to 3.8.
		maxX = 0.0R

		For Each row In rows
			xValue = GetGhostChartXValue(row, xMode)
			ddifSeries.Points.AddXY(xValue, row.DDIF)
			tdifSeries.Points.AddXY(xValue, row.TDIF)

			If xValue > maxX Then
				maxX = xValue
			End If
		Next

		chart.Series.Add(ddifSeries)
		chart.Series.Add(tdifSeries)

		If chart.ChartAreas.Count > 0 Then
			With chart.ChartAreas(0)
				.AxisX.Minimum = 0.0R
				.AxisX.Maximum = maxX

				' Distance mode uses numeric labels and drops any custom labels left from an
				' earlier elapsed-time draw; any other mode builds mm:ss or hh:mm:ss labels.
				If xMode = GHOST_CHART_XMODE_DISTANCE Then
					.AxisX.LabelStyle.Format = "F2"
					.AxisX.CustomLabels.Clear()
				Else
					ApplyElapsedTimeLabels(.AxisX, maxX)
				End If

				.RecalculateAxesScale()
			End With
		End If
	End Sub

	''' <summary>
	''' Keeps the series and area but removes their points and cursor lines. Setting the axis limits
	''' to NaN returns them to automatic scaling so the next data set is not drawn inside old
	''' limits.
	''' </summary>
	Public Sub ClearChartData(chart As Chart)
		If chart Is Nothing Then
			Return
		End If
		For Each s As Series In chart.Series
			s.Points.Clear()
		Next
		ClearChartCursor(chart)
		If chart.ChartAreas.Count > 0 Then
			With chart.ChartAreas(0)
				.AxisX.Minimum = Double.NaN
				.AxisX.Maximum = Double.NaN
				.AxisY.Minimum = Double.NaN
				.AxisY.Maximum = Double.NaN
				.AxisY2.Minimum = Double.NaN
				.AxisY2.Maximum = Double.NaN
				.AxisX.CustomLabels.Clear()
			End With
		End If
	End Sub

	''' <summary>
	''' Removes every strip line on the X, Y and Y2 axes; the next cursor call recreates them
	''' through EnsureStripLineCount. Invalidate followed by Update repaints at once instead of
	''' waiting for the next paint message.
	''' </summary>
	Public Sub ClearChartCursor(chart As Chart)
		If chart Is Nothing Then
			Return
		End If

		If chart.ChartAreas.Count = 0 Then
			Return
		End If

		With chart.ChartAreas(0)
			.AxisX.StripLines.Clear()
			.AxisY.StripLines.Clear()
			.AxisY2.StripLines.Clear()
		End With

		chart.Invalidate()
		chart.Update()
	End Sub

	''' <summary>
	''' Draws a crosshair with strip lines: index 0 on each axis is the current point and index 1 is
	''' the ghost point. A non-finite distance or value clears the cursor. Empty colours default to
	''' red for the X line and blue for the ghost lines; yColor has no default.
	''' </summary>
	Public Sub ShowChartCursor(chart As Chart, distanceKm As Double, yValue As Double, yLabel As String, yColor As Color, Optional xColor As Color = Nothing, Optional ghostDistanceKm As Double? = Nothing, Optional ghostYValue As Double? = Nothing, Optional ghostYLabel As String = "", Optional ghostYColor As Color = Nothing, Optional ghostXColor As Color = Nothing)
		If chart Is Nothing Then
			Return
		End If

		If chart.ChartAreas.Count = 0 Then
			Return
		End If
		If Double.IsNaN(distanceKm) = True OrElse Double.IsInfinity(distanceKm) = True Then
			ClearChartCursor(chart)
			Return
		End If

		If Double.IsNaN(yValue) = True OrElse Double.IsInfinity(yValue) = True Then
			ClearChartCursor(chart)
			Return
		End If

		If xColor.IsEmpty = True Then
			xColor = Color.Red
		End If
		If ghostXColor.IsEmpty = True Then
			ghostXColor = Color.Blue
		End If

		If ghostYColor.IsEmpty = True Then
			ghostYColor = Color.Blue
		End If

		With chart.ChartAreas(0)
			Dim axX As Axis = .AxisX
			Dim axY As Axis = .AxisY

			' Two strip lines per axis keep the indices fixed, so the ghost slot exists even when
			' no ghost is shown.
			EnsureStripLineCount(axX, 2, 1, StringAlignment.Near, StringAlignment.Near)
			EnsureStripLineCount(axY, 2, 2, StringAlignment.Far, StringAlignment.Far)

			' Cursor text is rescaled on every call because EnsureStripLineCount may have just
			' created strip lines, or the monitor DPI may have changed since the last draw.
			Dim fontSize As Single = GetChartCursorFontSize(chart, GetDeviceDpi(chart))
			ApplyStripLineFontDpi(axX, fontSize)
			ApplyStripLineFontDpi(axY, fontSize)

			Dim slX As StripLine = axX.StripLines(0)
			Dim slY As StripLine = axY.StripLines(0)
			' Clamping keeps a cursor at or beyond the axis ends just inside the plot so the line
			' stays visible.
			slX.IntervalOffset = ClampXValue(axX, distanceKm)
			slX.BorderColor = xColor
			slX.BorderWidth = 1
			slX.Text = distanceKm.ToString("F2") & " km"
			slX.TextAlignment = StringAlignment.Far
			slX.TextLineAlignment = StringAlignment.Near

			slY.IntervalOffset = ClampYValue(axY, yValue)
			slY.BorderColor = yColor
			slY.BorderWidth = 2
			slY.Text = yLabel
			slY.TextAlignment = StringAlignment.Far
			slY.TextLineAlignment = StringAlignment.Far

			Dim hasGhost As Boolean = False
			' A ghost cursor appears only when both its distance and value are present and finite;
			' otherwise slot 1 is hidden below.
			If ghostDistanceKm.HasValue = True AndAlso ghostYValue.HasValue = True Then
				If Double.IsNaN(ghostDistanceKm.Value) = False AndAlso Double.IsInfinity(ghostDistanceKm.Value) = False Then
					If Double.IsNaN(ghostYValue.Value) = False AndAlso Double.IsInfinity(ghostYValue.Value) = False Then
						hasGhost = True
					End If
				End If
			End If

			Dim slGX As StripLine = axX.StripLines(1)
			Dim slGY As StripLine = axY.StripLines(1)

			If hasGhost Then
				slGX.IntervalOffset = ClampXValue(axX, ghostDistanceKm.Value)
				slGX.BorderColor = ghostXColor
				slGX.BorderWidth = 1
				slGX.Text = ghostDistanceKm.Value.ToString("F2") & " km"
				slGX.TextAlignment = StringAlignment.Near
				slGX.TextLineAlignment = StringAlignment.Near

				slGY.IntervalOffset = ClampYValue(axY, ghostYValue.Value)
				slGY.BorderColor = ghostYColor
				slGY.BorderWidth = 2
				slGY.Text = ghostYLabel
				slGY.TextAlignment = StringAlignment.Near
				slGY.TextLineAlignment = StringAlignment.Near
			Else
				' The ghost lines are hidden by a zero border width and empty text instead of
				' being removed, which keeps slot indices stable for the next call.
				slGX.IntervalOffset = 0.0R
				slGX.BorderWidth = 0
				slGX.Text = ""

				slGY.IntervalOffset = 0.0R
				slGY.BorderWidth = 0
				slGY.Text = ""
			End If
		End With

		chart.Invalidate()
		chart.Update()
	End Sub

	''' <summary>
	''' Cursor for the ghost-difference chart: one X line, one DDIF line on the primary Y axis and
	''' one TDIF line on the secondary axis. Only the X position is clamped; the two Y offsets are
	''' used as given.
	''' </summary>
	Public Sub ShowGhostDiffCursor(chart As Chart, xValue As Double, ddifValue As Double, tdifValue As Double, Optional xLabel As String = "", Optional ddifLabel As String = "", Optional tdifLabel As String = "", Optional xColor As Color = Nothing, Optional ddifColor As Color = Nothing, Optional tdifColor As Color = Nothing)
		Dim axX As Axis
		Dim axY As Axis
		Dim axY2 As Axis
		Dim slX As StripLine
		Dim slY As StripLine
		Dim slY2 As StripLine

		If chart Is Nothing Then
			Return
		End If

		If chart.ChartAreas.Count = 0 Then
			Return
		End If

		If xColor.IsEmpty = True Then
			xColor = Color.Red
		End If
		If ddifColor.IsEmpty = True Then
			ddifColor = Color.DarkOrange
		End If
		If tdifColor.IsEmpty = True Then
			tdifColor = Color.RoyalBlue
		End If

		With chart.ChartAreas(0)
			axX = .AxisX
			axY = .AxisY
			axY2 = .AxisY2

			EnsureStripLineCount(axX, 1, 1, StringAlignment.Far, StringAlignment.Near)
			' The borderWidth and alignment arguments apply only to strip lines created here;
			' existing ones keep their settings until the assignments below overwrite them.
			EnsureStripLineCount(axY, 1, 2, StringAlignment.Far, StringAlignment.Far)
			EnsureStripLineCount(axY2, 1, 2, StringAlignment.Near, StringAlignment.Near)

			slX = axX.StripLines(0)
			slX.IntervalOffset = ClampXValue(axX, xValue)
			slX.BorderColor = xColor
			slX.BorderWidth = 1
			slX.Text = xLabel
			slX.TextAlignment = StringAlignment.Far
			slX.TextLineAlignment = StringAlignment.Near

			slY = axY.StripLines(0)
			slY.IntervalOffset = ddifValue
			slY.BorderColor = ddifColor
			slY.BorderWidth = 2
			slY.Text = ddifLabel
			slY.TextAlignment = StringAlignment.Far
			slY.TextLineAlignment = StringAlignment.Far

			slY2 = axY2.StripLines(0)
			slY2.IntervalOffset = tdifValue
			slY2.BorderColor = tdifColor
			slY2.BorderWidth = 2
			slY2.Text = tdifLabel
			slY2.TextAlignment = StringAlignment.Near
			slY2.TextLineAlignment = StringAlignment.Near
		End With

		chart.Invalidate()
		chart.Update()
	End Sub

	' ----------------------------------------
	' チャート種別ごとの表示定義をテーブル化
	' 見た目や軸設定を増やす時は、ここを見ればよい
	' ----------------------------------------
	Private Function BuildChartDefs() As T_CHART_DEF()
		' Seven entries, one per kind constant. Index order follows the kind values, but lookups
		' match Kind, so the order itself is not relied on.
		Dim defs(6) As T_CHART_DEF

		defs(0).Kind = CHART_KIND_ELEVATION
		defs(0).SeriesName = "Elevation"
		defs(0).AxisXTitle = "Distance (km)"
		defs(0).AxisYTitle = "Elevation (m)"
		defs(0).UseYRange = False
		defs(0).YMin = 0.0R
		defs(0).YMax = 0.0R
		defs(0).LineColor = Color.Blue
		' An alpha of 80 out of 255 makes the area fill translucent so grid lines show through
		' under the line series.
		defs(0).FillColor = Color.FromArgb(80, Color.DeepSkyBlue)

		defs(1).Kind = CHART_KIND_SPEED
		defs(1).SeriesName = "Speed"
		defs(1).AxisXTitle = "Distance (km)"
		defs(1).AxisYTitle = "Speed (km/h)"
		defs(1).UseYRange = False
		defs(1).YMin = 0.0R
		defs(1).YMax = 0.0R
		defs(1).LineColor = Color.DarkOrange
		defs(1).FillColor = Color.FromArgb(80, Color.Orange)

		defs(2).Kind = CHART_KIND_SLOPE
		defs(2).SeriesName = "Slope"
		defs(2).AxisXTitle = "Distance (km)"
		defs(2).AxisYTitle = "Slope (%)"
		' Slope is the only kind with a fixed Y range by default; DrawSingleAxisChart clamps slope
		' values outside it to the range edges.
		defs(2).UseYRange = True
		defs(2).YMin = DEFAULT_SLOPE_CHART_MIN
		defs(2).YMax = DEFAULT_SLOPE_CHART_MAX
		defs(2).LineColor = Color.DarkRed
		defs(2).FillColor = Color.FromArgb(80, Color.Salmon)

		defs(3).Kind = CHART_KIND_HR
		defs(3).SeriesName = "Heart Rate"
		defs(3).AxisXTitle = "Distance (km)"
		defs(3).AxisYTitle = "Heart Rate (bpm)"
		defs(3).UseYRange = False
		defs(3).YMin = 0.0R
		defs(3).YMax = 0.0R
		defs(3).LineColor = Color.Crimson
		defs(3).FillColor = Color.FromArgb(80, Color.LightCoral)

		defs(4).Kind = CHART_KIND_CADENCE
		defs(4).SeriesName = "Cadence"
		defs(4).AxisXTitle = "Distance (km)"
		defs(4).AxisYTitle = "Cadence (rpm)"
		defs(4).UseYRange = False
		defs(4).YMin = 0.0R
		defs(4).YMax = 0.0R
		defs(4).LineColor = Color.SeaGreen
		defs(4).FillColor = Color.FromArgb(80, Color.PaleGreen)

		defs(5).Kind = CHART_KIND_POWER
		defs(5).SeriesName = "Power"
		defs(5).AxisXTitle = "Distance (km)"
		defs(5).AxisYTitle = "Power (W)"
		defs(5).UseYRange = False
		defs(5).YMin = 0.0R
		defs(5).YMax = 0.0R
		defs(5).LineColor = Color.Purple
		defs(5).FillColor = Color.FromArgb(80, Color.Plum)

		defs(6).Kind = CHART_KIND_AIRTEMP
		defs(6).SeriesName = "Air Temp"
		defs(6).AxisXTitle = "Distance (km)"
		defs(6).AxisYTitle = "Air Temp (C)"
		defs(6).UseYRange = False
		defs(6).YMin = 0.0R
		defs(6).YMax = 0.0R
		defs(6).LineColor = Color.Teal
		defs(6).FillColor = Color.FromArgb(80, Color.LightCyan)

		Return defs
	End Function

	' ----------------------------------------
	' チャートの共通初期化
	' ----------------------------------------
	Public Sub PrepareChartBase(chart As Chart)
		' Rebuilds the chart from nothing: one area and one legend, with all previous series,
		' strip lines and custom labels dropped with the old area. Every draw method starts here,
		' so chart state never carries over between draws.
		If chart Is Nothing Then
			Return
		End If
		chart.Series.Clear()
		chart.ChartAreas.Clear()
		chart.Legends.Clear()

		Dim area As New ChartArea("DefaultArea")
		chart.ChartAreas.Add(area)
		Dim legend As New Legend("DefaultLegend")
		legend.Docking = Docking.Top
		chart.Legends.Add(legend)

		area.BackColor = CHART_PLOT_BACK_COLOR_NORMAL
		area.BorderColor = Color.Black
		area.BorderWidth = 1
		area.BorderDashStyle = ChartDashStyle.Solid
		area.Position.Auto = False
		area.InnerPlotPosition.Auto = False
		' Positions are percentages of the chart: the area takes the band from 5% to 95% in
		' height, and the plot inside it starts 12% from the left to leave room for Y labels.
		area.Position = New ElementPosition(0, 5, 100, 90)
		area.InnerPlotPosition = New ElementPosition(12, 5, 86, 70)

		SetupAxisCommon(area.AxisX)
		SetupAxisCommon(area.AxisY)
		SetupAxisCommon(area.AxisY2)

		area.AxisX.IsMarginVisible = False
		area.AxisY.IsMarginVisible = False
		area.AxisY2.IsMarginVisible = False

		area.AxisX.IntervalAutoMode = IntervalAutoMode.FixedCount
		area.AxisX.LabelStyle.Format = "F2"
		' Three-section format (positive;negative;zero) that prints a sign on both sides of zero,
		' for example " +5", "-3" and " 0".
		area.AxisY.LabelStyle.Format = " +0;-0; 0"
		area.AxisY2.LabelStyle.Format = " +0;-0; 0"

		area.AxisX.MajorGrid.Enabled = True
		area.AxisX.MajorGrid.LineColor = Color.LightGray
		area.AxisX.MajorGrid.LineDashStyle = ChartDashStyle.Dash

		area.AxisY.MajorGrid.Enabled = True
		area.AxisY.MajorGrid.LineColor = Color.LightGray
		area.AxisY.MajorGrid.LineDashStyle = ChartDashStyle.Dash

		area.AxisY2.MajorGrid.Enabled = False

		' Lets auto-scaled Y axes start near the data minimum instead of being pulled down to
		' zero.
		area.AxisY.IsStartedFromZero = False
		area.AxisY2.IsStartedFromZero = False

		' The secondary axis stays disabled unless ConfigureGhostChartArea turns it on.
		area.AxisY2.Enabled = AxisEnabled.False
		area.RecalculateAxesScale()
	End Sub

	Public Sub SetupAxisCommon(axis As Axis)
		' Fonts start at the base size; ApplyChartDpi replaces them with DPI-scaled ones right
		' after PrepareChartBase.
		axis.TitleFont = New Font(CHART_AXIS_FONT_NAME, CHART_AXIS_FONT_SIZE, FontStyle.Regular)
		axis.LabelStyle.Font = New Font(CHART_AXIS_FONT_NAME, CHART_AXIS_FONT_SIZE, FontStyle.Regular)
		axis.IsLabelAutoFit = False
		axis.TitleAlignment = StringAlignment.Center
		axis.LineColor = Color.Black
		axis.LabelStyle.ForeColor = Color.Black
	End Sub

	''' <summary>
	''' Runs once per chart: later calls find the existing entry and return, so the base DPI is the
	''' DPI from the first call. A DPI of zero or less is stored as 96.
	''' </summary>
	Private Sub InitializeChartDpi(chart As Chart)
		Dim state As T_CHART_DPI_STATE = Nothing
		Dim baseDpi As Integer

		If chart Is Nothing Then
			Return
		End If

		If m_ChartDpiState.TryGetValue(chart, state) = True Then
			Return
		End If

		baseDpi = GetDeviceDpi(chart)
		If baseDpi <= 0 Then baseDpi = 96

		state = New T_CHART_DPI_STATE()
		state.BaseDpi = baseDpi
		m_ChartDpiState.Add(chart, state)
	End Sub

	''' <summary>
	''' Scales axis and cursor fonts from the stored base DPI to the given DPI. A DPI of zero or
	''' less is replaced first by the device DPI, then by the base DPI. Axis lines widen by whole
	''' multiples of 96 DPI; for example 144 DPI gives CInt(1.5) = 2 pixels, and 120 DPI gives 1.
	''' </summary>
	Public Sub ApplyChartDpi(chart As Chart, dpi As Integer)
		Dim state As T_CHART_DPI_STATE = Nothing
		Dim axisFontSize As Single
		Dim cursorFontSize As Single
		Dim axisLineWidth As Integer
		If chart Is Nothing Then
			Return
		End If
		InitializeChartDpi(chart)
		If m_ChartDpiState.TryGetValue(chart, state) = False Then
			Return
		End If
		If dpi <= 0 Then dpi = GetDeviceDpi(chart)
		If dpi <= 0 Then dpi = state.BaseDpi
		axisFontSize = DpiScaleModule.ScaleFontSizeByDpi(CHART_AXIS_FONT_SIZE, dpi, state.BaseDpi)
		cursorFontSize = GetChartCursorFontSize(chart, dpi)
		axisLineWidth = Math.Max(1, CInt(dpi / 96.0R))
		' Y2 gets fonts but not a line width or cursor font here, so the ghost chart's secondary
		' axis keeps its default line and strip-line font.
		For Each area As ChartArea In chart.ChartAreas
			ApplyAxisFontDpi(area.AxisX, axisFontSize)
			ApplyAxisFontDpi(area.AxisY, axisFontSize)
			ApplyAxisFontDpi(area.AxisY2, axisFontSize)
			area.AxisX.LineWidth = axisLineWidth
			area.AxisY.LineWidth = axisLineWidth
			ApplyStripLineFontDpi(area.AxisX, cursorFontSize)
			ApplyStripLineFontDpi(area.AxisY, cursorFontSize)
		Next
		chart.Invalidate()
	End Sub

	''' <summary>
	''' A new Font is created only when the size differs by more than 0.01 point, so repeated calls
	''' at the same DPI do not allocate fonts.
	''' </summary>
	Private Sub ApplyAxisFontDpi(axis As Axis, fontSize As Single)
		If axis Is Nothing Then
			Return
		End If
		If Math.Abs(axis.TitleFont.Size - fontSize) > 0.01F Then
			axis.TitleFont = New Font(CHART_AXIS_FONT_NAME, fontSize, FontStyle.Regular)
		End If
		If Math.Abs(axis.LabelStyle.Font.Size - fontSize) > 0.01F Then
			axis.LabelStyle.Font = New Font(CHART_AXIS_FONT_NAME, fontSize, FontStyle.Regular)
		End If
	End Sub

	''' <summary>
	''' Returns the cursor font size for the given DPI relative to the chart's base DPI. With no
	''' chart or no stored state it returns the unscaled base size.
	''' </summary>
	Private Function GetChartCursorFontSize(chart As Chart, dpi As Integer) As Single
		Dim state As T_CHART_DPI_STATE = Nothing

		If chart Is Nothing Then
			Return CHART_CURSOR_FONT_SIZE
		End If

		InitializeChartDpi(chart)

		If m_ChartDpiState.TryGetValue(chart, state) = False Then
			Return CHART_CURSOR_FONT_SIZE
		End If

		If dpi <= 0 Then dpi = GetDeviceDpi(chart)
		If dpi <= 0 Then dpi = state.BaseDpi

		Return DpiScaleModule.ScaleFontSizeByDpi(CHART_CURSOR_FONT_SIZE, dpi, state.BaseDpi)
	End Function

	''' <summary>
	''' Strip lines without a font are skipped. The name, style and unit of the current font are
	''' kept; only the size changes.
	''' </summary>
	Private Sub ApplyStripLineFontDpi(axis As Axis, fontSize As Single)
		If axis Is Nothing Then
			Return
		End If

		For Each sl As StripLine In axis.StripLines
			If sl.Font Is Nothing = False Then
				If Math.Abs(sl.Font.Size - fontSize) > 0.01F Then
					sl.Font = New Font(sl.Font.Name, fontSize, sl.Font.Style, sl.Font.Unit)
				End If
			End If
		Next
	End Sub

	''' <summary>
	''' Shared drawing path for every GPX kind: chart reset, titles, range selection, series
	''' filling, then axis limits. Empty or Nothing points leave an empty chart with axis titles. A
	''' defined range whose minimum is not below its maximum also stops before any series is added.
	''' </summary>
	Private Sub DrawSingleAxisChart(points As List(Of GpxPoint), chart As Chart, chartKind As Integer, overrideMin As Double?, overrideMax As Double?, Optional slopeSmoothDistanceM As Double = 0.0R)
		Dim area As ChartArea
		Dim def As T_CHART_DEF
		Dim fillSeries As Series
		Dim lineSeries As Series
		Dim yRangeDefined As Boolean
		Dim yMin As Double
		Dim yMax As Double
		Dim point As GpxPoint
		Dim xValue As Double
		Dim yValue As Double
		Dim slopeValues As Double() = Nothing
		Dim minY As Double = 0.0R
		Dim maxY As Double = 0.0R
		Dim hasData As Boolean = False
		Dim centerY As Double
		Dim headroomY As Double
		If chart Is Nothing = True Then
			Return
		End If
		PrepareChartBase(chart)
		ApplyChartDpi(chart, GetDeviceDpi(chart))
		area = chart.ChartAreas(0)
		def = GetChartDef(chartKind)
		area.AxisX.Title = def.AxisXTitle
		area.AxisY.Title = def.AxisYTitle
		area.AxisY2.Enabled = AxisEnabled.False
		If points Is Nothing OrElse points.Count = 0 Then
			Return
		End If
		yRangeDefined = def.UseYRange
		yMin = def.YMin
		yMax = def.YMax
		' A supplied override turns on the fixed range even for kinds whose style does not use
		' one, and each bound can be overridden on its own.
		If overrideMin.HasValue = True Then
			yMin = overrideMin.Value
			yRangeDefined = True
		End If
		If overrideMax.HasValue = True Then
			yMax = overrideMax.Value
			yRangeDefined = True
		End If
		If (yRangeDefined = True) AndAlso (yMin >= yMax) Then
			Return
		End If
		' The area series is added before the line series, so the line is drawn on top of the
		' translucent fill.
		fillSeries = CreateAreaSeries(def.SeriesName & "Fill", def.FillColor)
		lineSeries = CreateLineSeries(def.SeriesName, def.LineColor, AxisType.Primary)
		fillSeries.IsVisibleInLegend = False
		lineSeries.IsVisibleInLegend = False
		' Slope values are computed for the whole list in one pass so the smoothing window is not
		' rescanned for each point.
		If chartKind = CHART_KIND_SLOPE Then
			slopeValues = BuildSlopeChartValues(points, slopeSmoothDistanceM)
		End If
		For i As Integer = 0 To points.Count - 1
			point = points(i)
			' Distances are in metres and are plotted in kilometres; 12345 m appears at X =
			' 12.345.
			xValue = point.Distance / 1000.0R
			If slopeValues Is Nothing = False Then
				yValue = slopeValues(i)
			Else
				yValue = GetChartValue(point, chartKind)
			End If
			' Points with a non-finite X or Y, such as a missing heart rate returned as NaN, are
			' left out of both series, so the line joins the neighbouring points.
			If Double.IsNaN(xValue) OrElse Double.IsInfinity(xValue) OrElse Double.IsNaN(yValue) OrElse Double.IsInfinity(yValue) Then
				Continue For
			End If
			' The minimum and maximum are taken before clamping, so they describe the real data;
			' they are only used when no fixed range applies.
			If hasData = True Then
				If yValue < minY Then minY = yValue
				If yValue > maxY Then maxY = yValue
			Else
				minY = yValue
				maxY = yValue
				hasData = True
			End If
			If yRangeDefined = True Then
				If yValue > yMax Then
					yValue = yMax
				ElseIf yValue < yMin Then
					yValue = yMin
				End If
			End If
			fillSeries.Points.AddXY(xValue, yValue)
			lineSeries.Points.AddXY(xValue, yValue)
		Next
		chart.Series.Add(fillSeries)
		chart.Series.Add(lineSeries)
		If yRangeDefined = True Then
			area.AxisY.Minimum = yMin
			area.AxisY.Maximum = yMax
		ElseIf (chartKind = CHART_KIND_ELEVATION) AndAlso (hasData = True) AndAlso ((maxY - minY) < ELEVATION_CHART_MIN_Y_RANGE_M) Then
			centerY = (minY + maxY) / 2.0R
			area.AxisY.Minimum = centerY - 5.0R
			area.AxisY.Maximum = centerY + 5.0R + 0.5R
		Else
			' The minimum is left to automatic scaling and only the top is set. A flat series
			' gives zero headroom, so 5% of the value's size is used with a floor of 1: flat data
			' at 200 gives a top of 210, and flat data at 0 gives a top of 1.
			area.AxisY.Minimum = Double.NaN
			If hasData = True Then
				headroomY = (maxY - minY) * CHART_Y_HEADROOM_RATIO
				If headroomY <= 0.0R Then
					headroomY = Math.Max(Math.Abs(maxY) * CHART_Y_HEADROOM_RATIO, 1.0R)
				End If
				area.AxisY.Maximum = maxY + headroomY
			Else
				area.AxisY.Maximum = Double.NaN
			End If
		End If
		area.AxisX.Minimum = 0.0R
		area.AxisX.LabelStyle.Format = "F2"
		area.AxisX.CustomLabels.Clear()
		area.RecalculateAxesScale()
	End Sub

	' ----------------------------------------
	' GhostDiff チャートの2軸設定
	' Y1: DDIF (Primary Axis)
	' Y2: TDIF (Secondary Axis)
	' ----------------------------------------
	Private Sub ConfigureGhostChartArea(chart As Chart, xMode As Integer)
		If chart Is Nothing Then
			Return
		End If

		If chart.ChartAreas.Count = 0 Then
			Return
		End If

		With chart.ChartAreas(0)
			.AxisY.Title = "DDIF (m)"
			.AxisY2.Title = "TDIF (sec)"
			.AxisY2.Enabled = AxisEnabled.True

			' One decimal with an explicit sign, so ahead and behind read as " +1.5" and "-1.5".
			.AxisY.LabelStyle.Format = " +0.0;-0.0; 0.0"
			.AxisY2.LabelStyle.Format = " +0.0;-0.0; 0.0"

			' Any mode other than elapsed gets distance titles here.
			If xMode = GHOST_CHART_XMODE_ELAPSED Then
				.AxisX.Title = "Elapsed Time"
				.AxisX.LabelStyle.Format = ""
			Else
				.AxisX.Title = "Distance (km)"
				.AxisX.LabelStyle.Format = "F2"
			End If
		End With
	End Sub

	''' <summary>
	''' The fill series has no border, so only the separate line series draws an outline.
	''' </summary>
	Private Function CreateAreaSeries(seriesName As String, fillColor As Color) As Series
		Return New Series(seriesName) With {
			.ChartType = SeriesChartType.Area,
			.Color = fillColor,
			.BorderWidth = 0,
			.XValueType = ChartValueType.Double,
			.YValueType = ChartValueType.Double
		}
	End Function

	Private Function CreateLineSeries(seriesName As String, lineColor As Color, yAxisType As AxisType) As Series
		Return New Series(seriesName) With {
			.ChartType = SeriesChartType.Line,
			.Color = lineColor,
			.BorderWidth = 2,
			.XValueType = ChartValueType.Double,
			.YValueType = ChartValueType.Double,
			.YAxisType = yAxisType
		}
	End Function

	''' <summary>
	''' Unknown kinds get the first entry's style, elevation, which matches the fallbacks in
	''' GetChartItemKey and GetChartItemText.
	''' </summary>
	Private Function GetChartDef(chartKind As Integer) As T_CHART_DEF
		Dim i As Integer

		For i = 0 To m_ChartDefs.Length - 1
			If m_ChartDefs(i).Kind = chartKind Then
				Return m_ChartDefs(i)
			End If
		Next

		Return m_ChartDefs(0)
	End Function

	''' <summary>
	''' Returns the raw value of one point for the kind. Heart rate of zero or less becomes NaN, so
	''' missing readings are skipped when drawing and show as an empty label. Unknown kinds also
	''' return NaN.
	''' </summary>
	Private Function GetChartValue(pt As GpxPoint, chartKind As Integer) As Double
		Select Case chartKind
			Case CHART_KIND_ELEVATION
				Return pt.Elevation
			Case CHART_KIND_SPEED
				Return pt.Speed
			Case CHART_KIND_SLOPE
				Return pt.Slope
			Case CHART_KIND_HR
				If pt.HR <= 0 Then
					Return Double.NaN
				End If
				Return pt.HR
			Case CHART_KIND_CADENCE
				Return pt.Cadence
			Case CHART_KIND_POWER
				Return pt.Power
			Case CHART_KIND_AIRTEMP
				Return pt.AirTemp
			Case Else
				Return Double.NaN
		End Select
	End Function

	' 傾斜チャート表示用の傾斜値列を生成する
	' - Pointsは編集後の値を保持する正本とする
	' - ここでは表示用にスムージングした値を作るだけとする
	' - スムージング指定が無い場合は Points の値をそのまま使う
	Private Function BuildSlopeChartValues(points As List(Of GpxPoint), slopeSmoothDistanceM As Double) As Double()
		' Two-pointer sliding window over distance. Both indices only move forward, so the window
		' is correct only when Distance does not decrease along the list. Each point's window
		' covers Distance − half through Distance + half, both ends included, which matches
		' CalcSlopeWindowAverage.
		Dim values(points.Count - 1) As Double
		Dim i As Integer
		Dim startIndex As Integer
		Dim endIndex As Integer
		Dim total As Double
		Dim count As Integer
		Dim half As Double
		Dim windowStartDistance As Double
		Dim windowEndDistance As Double

		If slopeSmoothDistanceM <= 0.0R Then
			For i = 0 To points.Count - 1
				values(i) = points(i).Slope
			Next
			Return values
		End If

		startIndex = 0
		endIndex = -1
		total = 0.0R
		' A 100 m smoothing distance gives half = 50, so a point at 1000 m averages every slope
		' whose distance lies from 950 to 1050 m.
		half = slopeSmoothDistanceM / 2.0R

		For i = 0 To points.Count - 1
			windowStartDistance = points(i).Distance - half
			windowEndDistance = points(i).Distance + half

			' Grow the right edge first, adding each newly included slope to the running total.
			Do While endIndex + 1 < points.Count AndAlso points(endIndex + 1).Distance <= windowEndDistance
				endIndex += 1
				total += points(endIndex).Slope
			Loop

			' Then drop points left of the window start, subtracting their slopes; a point exactly
			' at the start stays in.
			Do While startIndex <= endIndex AndAlso points(startIndex).Distance < windowStartDistance
				total -= points(startIndex).Slope
				startIndex += 1
			Loop

			count = endIndex - startIndex + 1
			If count > 0 Then
				values(i) = total / count
			Else
				' Returns the point's own slope when the window holds no points.
				values(i) = points(i).Slope
			End If
		Next

		Return values
	End Function

	''' <summary>
	''' Gives the same average as BuildSlopeChartValues for a single centre by scanning the whole
	''' list, so it does not depend on the points being in order. The fallback is returned when the
	''' list is empty, smoothing is off, or no point falls inside the window.
	''' </summary>
	Private Function CalcSlopeWindowAverage(points As List(Of GpxPoint), centerDistanceM As Double, slopeSmoothDistanceM As Double, fallbackValue As Double) As Double
		Dim half As Double
		Dim windowStart As Double
		Dim windowEnd As Double
		Dim total As Double
		Dim count As Integer

		If points Is Nothing = True Then
			Return fallbackValue
		End If

		If points.Count = 0 = True Then
			Return fallbackValue
		End If

		If slopeSmoothDistanceM <= 0.0R Then
			Return fallbackValue
		End If

		half = slopeSmoothDistanceM / 2.0R
		windowStart = centerDistanceM - half
		windowEnd = centerDistanceM + half

		total = 0.0R
		count = 0

		For i As Integer = 0 To points.Count - 1
			If points(i).Distance >= windowStart AndAlso points(i).Distance <= windowEnd Then
				total += points(i).Slope
				count += 1
			End If
		Next

		If count <= 0 Then
			Return fallbackValue
		End If

		Return total / count
	End Function

	''' <summary>
	''' Elapsed mode uses seconds as they are; any other mode converts metres to kilometres.
	''' </summary>
	Private Function GetGhostChartXValue(row As T_GHOST_DIFF_CHART_POINT, xMode As Integer) As Double
		If xMode = GHOST_CHART_XMODE_ELAPSED Then
			Return row.ElapsedSec
		End If

		Return row.DistanceM / 1000.0R
	End Function

	''' <summary>
	''' Puts one custom label at each multiple of the step from 0 to maxSec. Each label spans half a
	''' step on either side of its tick so the chart centres the text on it. For example, maxSec =
	''' 1000 gives a step of 300 and labels 00:00, 05:00, 10:00 and 15:00.
	''' </summary>
	Private Sub ApplyElapsedTimeLabels(axis As Axis, maxSec As Double)
		Dim stepSec As Double
		Dim tickSec As Double
		Dim label As CustomLabel

		axis.CustomLabels.Clear()

		If maxSec <= 0.0R Then Return

		stepSec = GetElapsedTimeLabelStep(maxSec)
		tickSec = 0.0R

		' The small tolerance keeps a final tick that lands exactly on maxSec even when repeated
		' addition leaves it a little above.
		Do While tickSec <= maxSec + 0.0001R
			label = New CustomLabel()
			label.FromPosition = tickSec - (stepSec / 2.0R)
			label.ToPosition = tickSec + (stepSec / 2.0R)
			label.Text = FormatElapsedTimeLabel(tickSec)
			axis.CustomLabels.Add(label)
			tickSec += stepSec
		Loop
	End Sub

	''' <summary>
	''' The step grows with the total time so the axis keeps a readable number of labels, from 30 s
	''' steps up to two minutes down to 30 min steps beyond two hours.
	''' </summary>
	Private Function GetElapsedTimeLabelStep(maxSec As Double) As Double
		If maxSec <= 120.0R Then Return 30.0R
		If maxSec <= 300.0R Then Return 60.0R
		If maxSec <= 900.0R Then Return 120.0R
		If maxSec <= 1800.0R Then Return 300.0R
		If maxSec <= 3600.0R Then Return 600.0R
		If maxSec <= 7200.0R Then Return 900.0R
		Return 1800.0R
	End Function

	Private Function FormatElapsedTimeLabel(totalSec As Double) As String
		Dim sec As Integer
		Dim hour As Integer
		Dim minute As Integer
		Dim second As Integer

		' CInt rounds to the nearest whole second, and negative times show as zero. 3725 s gives 1
		' h, 2 min and 5 s, formatted as "01:02:05"; under an hour only mm:ss is shown.
		sec = CInt(totalSec)
		If sec < 0 Then sec = 0

		hour = sec \ 3600
		minute = (sec Mod 3600) \ 60
		second = sec Mod 60

		If hour > 0 Then
			Return hour.ToString("00") & ":" & minute.ToString("00") & ":" & second.ToString("00")
		End If

		Return minute.ToString("00") & ":" & second.ToString("00")
	End Function

	''' <summary>
	''' Adds strip lines until the axis has at least needCount and never removes any. A StripWidth
	''' of 0 makes each one draw as a single line using its border.
	''' </summary>
	Private Sub EnsureStripLineCount(axis As Axis, needCount As Integer, borderWidth As Integer, textAlign As StringAlignment, lineAlign As StringAlignment)
		Dim sl As StripLine

		If axis Is Nothing Then
			Return
		End If

		Do While axis.StripLines.Count < needCount
			sl = New StripLine()
			sl.StripWidth = 0.0R
			sl.BorderWidth = borderWidth
			sl.TextAlignment = textAlign
			sl.TextLineAlignment = lineAlign
			axis.StripLines.Add(sl)
		Loop
	End Sub

	''' <summary>
	''' A NaN limit means the axis is auto-scaled, and the value is returned unchanged. Otherwise
	''' values at or beyond an end are pulled inside by 0.1% of the span; on an axis from 0 to 50
	''' the padding is 0.05, so −1 becomes 0.05 and 60 becomes 49.95.
	''' </summary>
	Private Function ClampXValue(axis As Axis, xValue As Double) As Double
		Dim xMin As Double
		Dim xMax As Double
		Dim padding As Double

		xMin = axis.Minimum
		xMax = axis.Maximum

		If Double.IsNaN(xMin) = True OrElse Double.IsNaN(xMax) = True Then
			Return xValue
		End If

		padding = (xMax - xMin) * 0.001R
		' A zero-width axis would give zero padding, so a small fixed padding is used instead.
		If padding <= 0.0R Then padding = 0.0001R

		If xValue <= xMin Then
			Return xMin + padding
		End If

		If xValue >= xMax Then
			Return xMax - padding
		End If

		Return xValue
	End Function

	''' <summary>
	''' Same clamping rule as ClampXValue, applied to a Y axis.
	''' </summary>
	Private Function ClampYValue(axis As Axis, yValue As Double) As Double
		Dim yMin As Double
		Dim yMax As Double
		Dim padding As Double

		yMin = axis.Minimum
		yMax = axis.Maximum

		If Double.IsNaN(yMin) = True OrElse Double.IsNaN(yMax) = True Then
			Return yValue
		End If

		padding = (yMax - yMin) * 0.001R
		If padding <= 0.0R Then padding = 0.0001R

		If yValue <= yMin Then
			Return yMin + padding
		End If

		If yValue >= yMax Then
			Return yMax - padding
		End If

		Return yValue
	End Function

	' ============================================================
	' GhostDiff チャートの表示行データ
	' ----------------------------------------
	' DistanceM   : チャートの X軸 (km 変換前の距離[m])
	' ElapsedSec  : 秒タイムX軸用
	' DDIF        : Y1軸
	' TDIF        : Y2軸
	' ============================================================
	Public Structure T_GHOST_DIFF_CHART_POINT
		Public DistanceM As Double
		Public ElapsedSec As Double
		Public DDIF As Double
		Public TDIF As Double
	End Structure

	''' <summary>
	''' Kept as a class rather than a structure because ConditionalWeakTable only accepts
	''' reference-type values.
	''' </summary>
	Private Class T_CHART_DPI_STATE
		Public BaseDpi As Integer
	End Class

	''' <summary>
	''' DrawGhostDiffChart treats only the distance value as distance when labelling the X axis,
	''' while GetGhostChartXValue and ConfigureGhostChartArea treat only the elapsed value as
	''' elapsed.
	''' </summary>
	Public Const GHOST_CHART_XMODE_DISTANCE As Integer = 0
	Public Const GHOST_CHART_XMODE_ELAPSED As Integer = 1

End Module
