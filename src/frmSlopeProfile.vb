Imports System.ComponentModel
Imports System.Windows.Forms.DataVisualization.Charting

Public Class frmSlopeProfile

    Public MainForm As frmMain
    Public isAppExit As Boolean = False

    'Chart area names.
    Private Const CHART_AREA_SEGMENT As String = "SegmentProfile"
    Private Const CHART_AREA_GRADE As String = "Slope"

    'Main series names.
    Private Const SERIES_ELEVATION As String = "Elevation"
    Private Const SERIES_GRADE_BAND As String = "SlopeBand"
    Private Const SERIES_GRADE_LABEL As String = "SlopeLabel"
    Private Const SERIES_GRADE_LINE As String = "SlopeLine"

    'Main constants.
    Private Const SEGMENT_PROFILE_ELEVATION_SAMPLE_INTERVAL_M As Double = 50.0
    Private Const SEGMENT_PROFILE_GRADE_DETAIL_INTERVAL_M As Double = 100.0
    Private Const SEGMENT_PROFILE_GRADE_AXIS_INTERVAL_PERCENT As Double = 2.0
    Private Const SEGMENT_PROFILE_ELEVATION_STEP_THRESHOLD_M As Double = 0.1
    Private Const SEGMENT_PROFILE_ELEVATION_AXIS_INTERVAL_M As Double = 100.0
    Private Const SEGMENT_PROFILE_DISTANCE_AXIS_INTERVAL_KM As Double = 1.0
    Private Const SEGMENT_PROFILE_ELEVATION_FILL_ALPHA As Integer = 128

    'Segment Profile chart area layout constants that are defined at a 192 DPI design.
    'Outer left margin for the Segment Profile chart area.
    Private Const SEGMENT_PROFILE_OUTER_LEFT_PX As Double = 18.0
    'Outer right margin for the Segment Profile chart area.
    Private Const SEGMENT_PROFILE_OUTER_RIGHT_PX As Double = 18.0
    'Outer top margin for the Segment Profile chart area.
    Private Const SEGMENT_PROFILE_OUTER_TOP_PX As Double = 12.0
    'Outer bottom margin for the Segment Profile chart area.
    Private Const SEGMENT_PROFILE_OUTER_BOTTOM_PX As Double = 10.0
    'Inner left margin for the Segment Profile plot area.
    Private Const SEGMENT_PROFILE_INNER_LEFT_PX As Double = 120.0
    'Inner right margin for the Segment Profile plot area.
    Private Const SEGMENT_PROFILE_INNER_RIGHT_PX As Double = 120.0
    'Inner top margin for the Segment Profile plot area.
    Private Const SEGMENT_PROFILE_INNER_TOP_PX As Double = 30.0
    'Inner bottom margin for the Segment Profile plot area.
    Private Const SEGMENT_PROFILE_INNER_BOTTOM_PX As Double = 75.0
    'Slope Profile label band height.
    Private Const SEGMENT_PROFILE_GRADE_LABEL_HEIGHT_PX As Double = 22.0
    'Gap between the Segment Profile chart area and the label band chart area.
    Private Const SEGMENT_PROFILE_GRADE_LABEL_GAP_PX As Double = 20.0

    'Chart font constants.
    Private Const SEGMENT_PROFILE_AXIS_FONT_SIZE As Single = 8.0F
    Private Const SEGMENT_PROFILE_MESSAGE_FONT_SIZE As Single = 10.0F

    'Receives Segment Profile data from the caller.
    Public Structure T_SEGMENT_PROFILE_POINT
        '米。
        Public DistanceM As Double
        '標高[m]。
        Public ElevationM As Double
        '区間勾配[%]。
        Public SlopePercent As Double
    End Structure

    'Optimizes elevation data into constant-elevation runs.
    Private Structure T_ELEVATION_RUN
        '米。
        Public StartDistanceM As Double
        '米。
        Public EndDistanceM As Double
        '標高[m]。
        Public ElevationM As Double
    End Structure

    'Holds a grade label or color band segment.
    Private Structure T_GRADE_BAND_SEGMENT
        '米。
        Public StartDistanceM As Double
        '米。
        Public EndDistanceM As Double
        '平均勾配[%]。
        Public GradePercent As Double
    End Structure

    'Holds grade-band color thresholds.
    Private Structure T_GRADE_BAND_RULE
        '最大勾配[%]。
        Public MaxGradePercent As Double
        '帯色。
        Public BandColor As Color
        'ラベル文字色。
        Public LabelColor As Color
    End Structure

    'Holds the current Segment Profile data.
    Private _profilePoints As List(Of T_SEGMENT_PROFILE_POINT)

    'Holds calculated grade-band segments.
    Private _gradeBandSegments As List(Of T_GRADE_BAND_SEGMENT)

    '米。
    Private _gradeLabelIntervalM As Double

    'Holds the display start distance.
    Private _displayFirstDistanceM As Double
    '米。
    Private _displayStartDistanceM As Double

    'Holds the display end distance.
    Private _displayEndDistanceM As Double

    'Holds grade-band color thresholds.
    Private Shared ReadOnly GRADE_BAND_RULES As T_GRADE_BAND_RULE() = CreateGradeBandRules()

    'Holds the fonts created for the chart by this form.
    Private _chartFonts As New List(Of Font)

    Private Sub frmSlopeProfile_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        'フォームの初期化。
        InitSegmentProfileChart()
    End Sub

    Private Sub frmSlopeProfile_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Resize
        '図内枠を描画し直す。
        ApplySegmentProfileChartLayout()
    End Sub

    'Receives Segment Profile data from the caller.
    Public Sub SetSegmentProfileData(ByVal profilePoints As List(Of T_SEGMENT_PROFILE_POINT),
                                     ByVal gradeLabelIntervalM As Double,
                                     Optional ByVal displayStartDistanceM As Double = -1,
                                     Optional ByVal displayEndDistanceM As Double = -1)

        'データのコピーを作成する。
        _profilePoints = New List(Of T_SEGMENT_PROFILE_POINT)
        If (profilePoints Is Nothing) Then
            'データ無しで描画する。
            DrawSegmentProfile()
            Exit Sub
        End If
        For Each profilePoint As T_SEGMENT_PROFILE_POINT In profilePoints
            ' The points are structures, so this builds an independent list of value copies. Later
            ' changes to the caller's list do not reach this form.
            _profilePoints.Add(profilePoint)
        Next profilePoint

        'データを反映する。
        _gradeLabelIntervalM = gradeLabelIntervalM
        ' A negative value, such as the default -1, means "use the start or end of the data".
        ' Other values are clamped into the data span when drawing.
        _displayStartDistanceM = displayStartDistanceM
        _displayEndDistanceM = displayEndDistanceM

        'Segment Profile の描画。
        DrawSegmentProfile()

    End Sub

    Private Sub InitSegmentProfileChart()

        'Reset the generated grade-band series.
        ChtSegmentProfile.Dock = DockStyle.Fill
        ' Band segments are cleared with the series, so a failed draw cannot paint bands left over
        ' from an earlier draw.
        _gradeBandSegments = Nothing

        'Prepare the chart base.
        ChartDrawModule.PrepareChartBase(ChtSegmentProfile)

        'Destroy the elements generated before.
        ChtSegmentProfile.ChartAreas.Clear()
        ' The designer's "ChartArea1" and "Series1" are removed here. Only the areas named by the
        ' constants exist after this.
        ChtSegmentProfile.Series.Clear()
        ChtSegmentProfile.Legends.Clear()
        ChtSegmentProfile.Titles.Clear()
        DisposeChartFonts(_chartFonts)

        '--------------------------------------------------------------------------------
        'Segment Profile (First)
        '--------------------------------------------------------------------------------

        'Create a chart area.
        Dim areaSegment As New ChartArea(CHART_AREA_SEGMENT)

        'Setup axis titles for Segment Profile.
        areaSegment.AxisX.Title = "Distance (km)"
        areaSegment.AxisY.Title = "Elevation (m)"
        areaSegment.AxisY2.Title = "Slope (%)"

        '値ラベルの書式を設定する。
        areaSegment.AxisX.LabelStyle.Format = "0.0"
        areaSegment.AxisY.LabelStyle.Format = "0"
        areaSegment.AxisY2.LabelStyle.Format = "0.0"

        'Setup axis common for Segment Profile.
        ChartDrawModule.SetupAxisCommon(areaSegment.AxisX)
        ChartDrawModule.SetupAxisCommon(areaSegment.AxisY)
        ChartDrawModule.SetupAxisCommon(areaSegment.AxisY2)

        'Setup gridline for Segment Profile.
        areaSegment.AxisX.MajorGrid.LineColor = Color.Gainsboro
        areaSegment.AxisY.MajorGrid.LineColor = Color.Gainsboro

        'Result of setting the interval of 0.5[km] to AxisX.
        areaSegment.AxisX.MinorTickMark.Enabled = True
        areaSegment.AxisX.MinorTickMark.Interval = 0.5
        areaSegment.AxisX.MinorTickMark.LineColor = Color.LightGray
        areaSegment.AxisX.MinorTickMark.Size = 0.8F
        areaSegment.AxisX.MinorGrid.Enabled = True
        areaSegment.AxisX.MinorGrid.Interval = 0.5
        areaSegment.AxisX.MinorGrid.LineColor = Color.FromArgb(235, 235, 235)
        areaSegment.AxisX.MinorGrid.LineDashStyle = ChartDashStyle.Dot

        'Disable margin of AxisX.
        areaSegment.AxisX.Minimum = 0
        areaSegment.AxisX.IsMarginVisible = False
        areaSegment.AxisX.LabelStyle.IsEndLabelVisible = True

        'Enable the secondary axis for the slope series.
        areaSegment.AxisY2.Enabled = AxisEnabled.True
        areaSegment.AxisY2.MajorGrid.Enabled = False

        'Prepare manual inner-plot position.
        areaSegment.Position.Auto = False
        areaSegment.InnerPlotPosition.Auto = False

        '--------------------------------------------------------------------------------
        'Slope Profile (First)
        '--------------------------------------------------------------------------------

        'Create a chart area.
        Dim areaGrade As New ChartArea(CHART_AREA_GRADE)

        'Setup axis titles for Slope Profile.
        areaGrade.AxisX.Title = ""
        areaGrade.AxisY.Title = ""

        'Setup value labels for Slope Profile.
        areaGrade.AxisX.LabelStyle.Enabled = False
        areaGrade.AxisY.LabelStyle.Enabled = False

        'Setup axis common for Slope Profile.
        ChartDrawModule.SetupAxisCommon(areaGrade.AxisX)
        ChartDrawModule.SetupAxisCommon(areaGrade.AxisY)
        ChartDrawModule.SetupAxisCommon(areaGrade.AxisY2)

        'Disable margin of AxisX.
        areaGrade.AxisX.Minimum = 0
        areaGrade.AxisX.IsMarginVisible = False
        areaGrade.AxisX.LabelStyle.IsEndLabelVisible = True

        'Setup gridline for Grade.
        areaGrade.AxisX.MajorGrid.Enabled = False
        areaGrade.AxisY.MajorGrid.Enabled = False

        'Disable tick marks.
        areaGrade.AxisX.MajorTickMark.Enabled = False
        areaGrade.AxisY.MajorTickMark.Enabled = False

        'Setup axis line width to zero.
        areaGrade.AxisX.LineWidth = 0
        areaGrade.AxisY.LineWidth = 0

        'Setup secondary axis Y for Grade.
        areaGrade.AxisY2.Enabled = AxisEnabled.False

        'Prepare manual inner-plot position.
        areaGrade.Position.Auto = False
        areaGrade.InnerPlotPosition.Auto = False

        '--------------------------------------------------------------------------------
        'Add chart areas.
        '--------------------------------------------------------------------------------

        'Add the Segment Profile chart area.
        ChtSegmentProfile.ChartAreas.Add(areaSegment)

        'Add the Slope Profile chart area.
        ChtSegmentProfile.ChartAreas.Add(areaGrade)

        'Scale chart fonts to the current screen DPI.
        ApplySlopeProfileChartDpi(GetDeviceDpi(ChtSegmentProfile))

        'Segment Profile表領域に枠囲みをする。
        ApplySegmentProfileChartLayout()

    End Sub

    Public Sub New(ByVal main As frmMain)

        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        MainForm = main

    End Sub

    'Respond to DPI changes while the program is running.
#If Not MONO Then
    Protected Overrides Sub OnDpiChanged(ByVal e As DpiChangedEventArgs)

        '既定の処理を実行する。
        MyBase.OnDpiChanged(e)

        'Scale chart fonts to the new screen DPI.
        ApplySlopeProfileChartDpi(e.DeviceDpiNew)

        'Update Segment Profile outer frame layout.
        ApplySegmentProfileChartLayout()

    End Sub
#End If

    'Scale chart fonts used by this form to the target DPI.
    Private Sub ApplySlopeProfileChartDpi(ByVal dpi As Integer)

        'Validate DPI.
        If (dpi <= 0) Then
            ' A DeviceDpi of 0 or less is treated as the 192 DPI design size.
            dpi = DpiScaleModule.DESIGN_DPI_192
        End If

        'Calculate scaled font size.
        Dim axisFontSize As Single = DpiScaleModule.ScaleFontSizeByDpi(SEGMENT_PROFILE_AXIS_FONT_SIZE, dpi, DpiScaleModule.DESIGN_DPI_192)
        Dim messageFontSize As Single = DpiScaleModule.ScaleFontSizeByDpi(SEGMENT_PROFILE_MESSAGE_FONT_SIZE, dpi, DpiScaleModule.DESIGN_DPI_192)

        'Keep the fonts being replaced.
        Dim oldFonts As List(Of Font) = _chartFonts
        _chartFonts = New List(Of Font)

        'Apply font size to chart axes.
        For Each area As ChartArea In ChtSegmentProfile.ChartAreas
            area.AxisX.TitleFont = CreateChartFont(axisFontSize)
            area.AxisX.LabelStyle.Font = CreateChartFont(axisFontSize)
            area.AxisY.TitleFont = CreateChartFont(axisFontSize)
            area.AxisY.LabelStyle.Font = CreateChartFont(axisFontSize)
            area.AxisY2.TitleFont = CreateChartFont(axisFontSize)
            area.AxisY2.LabelStyle.Font = CreateChartFont(axisFontSize)
        Next area

        'Apply font size to grade detail labels.
        For Each series As Series In ChtSegmentProfile.Series
            ' Only the first series named SERIES_GRADE_LABEL is updated, and at most one is ever
            ' added per draw.
            If (series.Name = SERIES_GRADE_LABEL) Then
                series.Font = CreateChartFont(axisFontSize)
                Exit For
            End If
        Next series

        'Apply font size to message titles.
        For Each title As Title In ChtSegmentProfile.Titles
            title.Font = CreateChartFont(messageFontSize)
        Next title

        'Release the replaced fonts.
        DisposeChartFonts(oldFonts)

        'Trigger repaint.
        ChtSegmentProfile.Invalidate()

    End Sub

    'Create a chart font owned by this form.
    Private Function CreateChartFont(ByVal size As Single) As Font
        Dim chartFont As New Font("MS UI Gothic", size, FontStyle.Regular)
        _chartFonts.Add(chartFont)
        Return chartFont
    End Function

    'Release the given chart fonts.
    Private Sub DisposeChartFonts(ByVal chartFonts As List(Of Font))
        For Each chartFont As Font In chartFonts
            chartFont.Dispose()
        Next chartFont
        chartFonts.Clear()
    End Sub

    '図全体の配置を設定する。
    Private Sub ApplySegmentProfileChartLayout()

        '図内枠を設定する条件を確認する。
        If ChtSegmentProfile Is Nothing Then Exit Sub
        ' The named lookups below need both areas made by InitSegmentProfileChart. The designer
        ' chart has only "ChartArea1", and Resize can run before Load.
        If (ChtSegmentProfile.ChartAreas.Count < 2) Then Exit Sub

        'Get the current ChartControl client size.
        Dim ctrlWidth As Double = CType(ChtSegmentProfile.ClientSize.Width, Double)
        Dim ctrlHeight As Double = CType(ChtSegmentProfile.ClientSize.Height, Double)
        If (ctrlWidth <= 0) Then Exit Sub
        If (ctrlHeight <= 0) Then Exit Sub

        '--------------------------------------------------------------------------------
        'Create the chart layout.
        '--------------------------------------------------------------------------------

        'Get the current screen DPI.
        Dim displayDpi As Integer = GetDeviceDpi(ChtSegmentProfile)
        ' A DeviceDpi of 0 or less falls back to the 192 DPI design, which gives a scale of 1.
        If (displayDpi <= 0) Then
            displayDpi = DpiScaleModule.DESIGN_DPI_192
        End If

        'Get the scaling rate from 192 DPI design.
        Dim dpiScale As Double = displayDpi / DpiScaleModule.DESIGN_DPI_192

        '--------------------------------------------------------------------------------
        'Convert pixel constants into chart area ratio.
        '--------------------------------------------------------------------------------

        Dim outerLeftPx As Double = SEGMENT_PROFILE_OUTER_LEFT_PX * dpiScale
        Dim outerRightPx As Double = SEGMENT_PROFILE_OUTER_RIGHT_PX * dpiScale
        Dim outerTopPx As Double = SEGMENT_PROFILE_OUTER_TOP_PX * dpiScale
        Dim outerBottomPx As Double = SEGMENT_PROFILE_OUTER_BOTTOM_PX * dpiScale
        Dim innerLeftPx As Double = SEGMENT_PROFILE_INNER_LEFT_PX * dpiScale
        Dim innerRightPx As Double = SEGMENT_PROFILE_INNER_RIGHT_PX * dpiScale
        Dim innerTopPx As Double = SEGMENT_PROFILE_INNER_TOP_PX * dpiScale
        Dim innerBottomPx As Double = SEGMENT_PROFILE_INNER_BOTTOM_PX * dpiScale
        Dim gradeLabelHeightPx As Double = SEGMENT_PROFILE_GRADE_LABEL_HEIGHT_PX * dpiScale
        Dim gradeLabelGapPx As Double = SEGMENT_PROFILE_GRADE_LABEL_GAP_PX * dpiScale

        'Calculate area size after outer margin.
        Dim segmentAreaWidthPx As Double = ctrlWidth - outerLeftPx - outerRightPx
        Dim segmentAreaHeightPx As Double = ctrlHeight - outerTopPx - outerBottomPx - gradeLabelGapPx - gradeLabelHeightPx

        'Keep the drawing area valid.
        If (segmentAreaWidthPx < SEGMENT_PROFILE_OUTER_BOTTOM_PX) Then
            segmentAreaWidthPx = SEGMENT_PROFILE_OUTER_BOTTOM_PX
        End If
        If (segmentAreaHeightPx < SEGMENT_PROFILE_OUTER_BOTTOM_PX) Then
            segmentAreaHeightPx = SEGMENT_PROFILE_OUTER_BOTTOM_PX
        End If

        'Convert pixel positions into chart area ratios.
        Dim segmentAreaLeftRate As Single = CType(outerLeftPx / ctrlWidth * 100, Single)
        ' ChartArea.Position is in percent of the chart control, so the DPI-scaled pixels are
        ' divided by the client size. Example: 800 px wide at 96 DPI gives scale 0.5 and outer
        ' left 9 px, which is 1.125 %.
        Dim segmentAreaWidthRate As Single = CType(segmentAreaWidthPx / ctrlWidth * 100, Single)
        Dim segmentAreaTopRate As Single = CType(outerTopPx / ctrlHeight * 100, Single)
        Dim segmentAreaHeightRate As Single = CType(segmentAreaHeightPx / ctrlHeight * 100, Single)
        ' The label band sits below the profile area and is separated from it by the scaled gap.
        ' Its height was subtracted from segmentAreaHeightPx above, so both areas fit the control.
        Dim gradeAreaTopRate As Single = CType((outerTopPx + segmentAreaHeightPx + gradeLabelGapPx) / ctrlHeight * 100, Single)
        Dim gradeAreaHeightRate As Single = CType(gradeLabelHeightPx / ctrlHeight * 100, Single)

        'Calculate inner-plot area size after inner margin.
        Dim innerPlotWidthPx As Double = segmentAreaWidthPx - innerLeftPx - innerRightPx
        Dim innerPlotHeightPx As Double = segmentAreaHeightPx - innerTopPx - innerBottomPx

        'Keep inner-plot drawing area valid.
        If (innerPlotWidthPx < SEGMENT_PROFILE_OUTER_BOTTOM_PX) Then
            innerPlotWidthPx = SEGMENT_PROFILE_OUTER_BOTTOM_PX
        End If
        If (innerPlotHeightPx < SEGMENT_PROFILE_OUTER_BOTTOM_PX) Then
            innerPlotHeightPx = SEGMENT_PROFILE_OUTER_BOTTOM_PX
        End If

        'Keep the inner margins and plot within the chart area.
        Dim innerAreaWidthPx As Double = Math.Max(segmentAreaWidthPx, innerLeftPx + innerPlotWidthPx + innerRightPx)
        Dim innerAreaHeightPx As Double = Math.Max(segmentAreaHeightPx, innerTopPx + innerPlotHeightPx + innerBottomPx)

        'Convert pixel sizes into inner-plot ratios.
        Dim innerPlotLeftRate As Single = CType(innerLeftPx / innerAreaWidthPx * 100, Single)
        ' InnerPlotPosition is in percent of its own chart area, not of the control, so the
        ' divisor is the area size. Example: 800 px at scale 0.5 gives an area width of 782 px and
        ' an inner left of 60 / 782, which is 7.67 %.
        Dim innerPlotWidthRate As Single = CType(innerPlotWidthPx / innerAreaWidthPx * 100, Single)
        Dim innerPlotTopRate As Single = CType(innerTopPx / innerAreaHeightPx * 100, Single)
        Dim innerPlotHeightRate As Single = CType(innerPlotHeightPx / innerAreaHeightPx * 100, Single)

        '--------------------------------------------------------------------------------
        'Apply the Segment Profile frame.
        '--------------------------------------------------------------------------------

        'Apply the rectangle of "Segment Profile".
        Dim areaSegment As ChartArea = ChtSegmentProfile.ChartAreas(CHART_AREA_SEGMENT)
        areaSegment.Position.X = segmentAreaLeftRate
        areaSegment.Position.Y = segmentAreaTopRate
        areaSegment.Position.Width = segmentAreaWidthRate
        areaSegment.Position.Height = segmentAreaHeightRate

        'Apply the inner-plot rectangle of "Segment Profile".
        areaSegment.InnerPlotPosition.X = innerPlotLeftRate
        areaSegment.InnerPlotPosition.Y = innerPlotTopRate
        areaSegment.InnerPlotPosition.Width = innerPlotWidthRate
        areaSegment.InnerPlotPosition.Height = innerPlotHeightRate

        '--------------------------------------------------------------------------------
        'Apply the Slope Profile label band.
        '--------------------------------------------------------------------------------

        'Apply the rectangle of "Slope Profile".
        Dim areaGrade As ChartArea = ChtSegmentProfile.ChartAreas(CHART_AREA_GRADE)
        areaGrade.Position.X = segmentAreaLeftRate
        areaGrade.Position.Y = gradeAreaTopRate
        areaGrade.Position.Width = segmentAreaWidthRate
        areaGrade.Position.Height = gradeAreaHeightRate

        'Apply the inner-plot rectangle of "Slope Profile".
        'Match the inner-plot width to the Segment Profile chart area, because distance is used as the common X axis.
        areaGrade.InnerPlotPosition.X = innerPlotLeftRate
        areaGrade.InnerPlotPosition.Y = 0
        areaGrade.InnerPlotPosition.Width = innerPlotWidthRate
        ' The inner plot fills the whole label band vertically, because it has no axis labels to
        ' leave room for.
        areaGrade.InnerPlotPosition.Height = 100

    End Sub

    'Draw the Segment Profile chart.
    Private Sub DrawSegmentProfile()

        'Clear and initialize the chart.
        InitSegmentProfileChart()

        'データが欠落していれば、その旨メッセージを表示して抜ける。
        If (_profilePoints Is Nothing) Then
            ShowSegmentProfileMessage("Select a point first.")
            Exit Sub
        End If
        ' Both a missing list and a list with fewer than 2 points show the prompt.
        ' SetSegmentProfileData stores an empty list for Nothing, so it lands here.
        If (_profilePoints.Count < 2) Then
            ShowSegmentProfileMessage("Select a point first.")
            Exit Sub
        End If

        '計算対象の区間距離を取得する。
        Dim calcFirstDistanceM As Double = _profilePoints(0).DistanceM
        Dim calcLastDistanceM As Double = _profilePoints(_profilePoints.Count - 1).DistanceM

        'データが無ければ抜ける。
        If (calcLastDistanceM <= calcFirstDistanceM) Then
            ' A zero or reversed distance span leaves the chart blank with no message, because the
            ' titles were cleared by the rebuild above.
            Exit Sub
        End If

        '表示開始距離と表示終了距離を取得する。
        Dim firstDistanceM As Double = GetValidDisplayStartDistance(calcFirstDistanceM, calcLastDistanceM)
        Dim lastDistanceM As Double = GetValidDisplayEndDistance(calcFirstDistanceM, calcLastDistanceM)
        Dim displayRangeDistanceM As Double = lastDistanceM - firstDistanceM

        'データが無ければ抜ける。
        If (displayRangeDistanceM <= 0) Then
            ' The start and end are each clamped into the data span. A requested start at or past
            ' the end therefore gives a zero range and a blank chart.
            Exit Sub
        End If

        'Create display points.
        Dim displayPoints As List(Of T_SEGMENT_PROFILE_POINT) = BuildDisplayElevationPoints(_profilePoints, SEGMENT_PROFILE_ELEVATION_SAMPLE_INTERVAL_M, SEGMENT_PROFILE_ELEVATION_STEP_THRESHOLD_M)

        'Do nothing if display points are unavailable.
        If (displayPoints Is Nothing) Then
            Exit Sub
        End If
        If (displayPoints.Count < 2) Then
            Exit Sub
        End If

        '表示範囲の点列を生成する。
        Dim rangedPoints As List(Of T_SEGMENT_PROFILE_POINT) = BuildDistanceRangePoints(displayPoints,
                                                                                        firstDistanceM,
                                                                                        lastDistanceM,
                                                                                        SEGMENT_PROFILE_ELEVATION_SAMPLE_INTERVAL_M)
        '点列の生成に失敗していれば抜ける。
        If (rangedPoints Is Nothing) Then
            Exit Sub
        End If
        If (rangedPoints.Count < 2) Then
            Exit Sub
        End If

        '標高の最低点と最高点を検索する。
        Dim elevationMinM As Double = rangedPoints(0).ElevationM
        Dim elevationMaxM As Double = rangedPoints(0).ElevationM

        For Each rangedPoint As T_SEGMENT_PROFILE_POINT In rangedPoints
            If (rangedPoint.ElevationM < elevationMinM) Then elevationMinM = rangedPoint.ElevationM
            If (rangedPoint.ElevationM > elevationMaxM) Then elevationMaxM = rangedPoint.ElevationM
        Next rangedPoint


        'Calculate grade-band segments.
        _displayFirstDistanceM = firstDistanceM
        _gradeBandSegments = BuildGradeBandSegments(firstDistanceM, lastDistanceM, displayPoints)

        'Calculate AxisY range.
        Dim elevationAxisMinimumM As Double = RoundDownAxisValue(elevationMinM, SEGMENT_PROFILE_ELEVATION_AXIS_INTERVAL_M)
        ' Elevation bounds snap outward to 100 m. Example: 312 to 487 m gives 300 to 500.
        Dim elevationAxisMaximumM As Double = RoundUpAxisValue(elevationMaxM, SEGMENT_PROFILE_ELEVATION_AXIS_INTERVAL_M)

        'Avoid zero height.
        If (elevationAxisMaximumM <= elevationAxisMinimumM) Then
            ' A flat profile on an exact multiple gives equal bounds, such as 300 and 300. The
            ' axis is widened to one interval, 300 to 400.
            elevationAxisMaximumM = elevationAxisMinimumM + SEGMENT_PROFILE_ELEVATION_AXIS_INTERVAL_M
        End If

        '表示距離(km)を算出する。
        Dim axisMaximumKm As Double = Math.Round(displayRangeDistanceM / 1000, 1)

        '表示距離が無ければ既定の値にする。
        If (axisMaximumKm <= 0) Then
            axisMaximumKm = SEGMENT_PROFILE_DISTANCE_AXIS_INTERVAL_KM
        End If

        'Apply distance axis setting.
        Dim distanceAxisInterval As Double = SEGMENT_PROFILE_DISTANCE_AXIS_INTERVAL_KM

        'Apply Segment Profile axis settings.
        Dim areaSegment As ChartArea = ChtSegmentProfile.ChartAreas(CHART_AREA_SEGMENT)
        areaSegment.AxisX.Minimum = 0
        ' The axis end is the display range rounded to 0.1 km by Math.Round, which uses banker's
        ' rounding. Example: 1230 m gives 1.2 and 1260 m gives 1.3. A zero result falls back to 1
        ' km above.
        areaSegment.AxisX.Maximum = axisMaximumKm
        areaSegment.AxisX.Interval = distanceAxisInterval
        areaSegment.AxisX.IsMarginVisible = False
        areaSegment.AxisX.LabelStyle.IsEndLabelVisible = True
        areaSegment.AxisX.MinorTickMark.Enabled = True
        areaSegment.AxisX.MinorTickMark.Interval = 0.5
        areaSegment.AxisX.MinorTickMark.LineColor = Color.LightGray
        areaSegment.AxisX.MinorTickMark.Size = 0.8F
        areaSegment.AxisX.MinorGrid.Enabled = True
        areaSegment.AxisX.MinorGrid.Interval = 0.5
        areaSegment.AxisX.MinorGrid.LineColor = Color.FromArgb(235, 235, 235)
        areaSegment.AxisX.MinorGrid.LineDashStyle = ChartDashStyle.Dot
        areaSegment.AxisY.Minimum = elevationAxisMinimumM
        areaSegment.AxisY.Maximum = elevationAxisMaximumM
        areaSegment.AxisY.Interval = SEGMENT_PROFILE_ELEVATION_AXIS_INTERVAL_M

        'Calculate grade detail points once.
        Dim gradeDetailPoints As List(Of T_SEGMENT_PROFILE_POINT) = BuildGradeDetailPoints(displayPoints,
                                                                                           firstDistanceM,
                                                                                           lastDistanceM,
                                                                                           SEGMENT_PROFILE_GRADE_DETAIL_INTERVAL_M)

        'Apply grade axis setting from grade detail points.
        ConfigureGradeAxis(areaSegment, gradeDetailPoints)

        'Draw elevation bands.
        DrawElevationBandSeries(rangedPoints, elevationAxisMinimumM)
        'Draw elevation line.
        DrawElevationLineSeries(rangedPoints)

        'Draw slope line.
        DrawGradeLineSeries(gradeDetailPoints)

        'Draw slope labels.
        DrawGradeLabelSeries(displayRangeDistanceM, axisMaximumKm)

        'Update the chart display.
        ChtSegmentProfile.Invalidate()

    End Sub

    ''' <summary>
    ''' Any earlier title is removed, so only one message shows at a time. The message font uses the
    ''' same 192 DPI base as the axes.
    ''' </summary>
    Private Sub ShowSegmentProfileMessage(ByVal msg As String)

        ChtSegmentProfile.Titles.Clear()

        Dim title As New Title(msg)

        'setup title
        title.Docking = Docking.Top
        title.Alignment = ContentAlignment.MiddleCenter
        title.ForeColor = Color.DimGray

        'Get the current screen DPI.
        Dim dpi As Integer = GetDeviceDpi(ChtSegmentProfile)
        If (dpi <= 0) Then
            dpi = DpiScaleModule.DESIGN_DPI_192
        End If
        Dim messageFontSize As Single = DpiScaleModule.ScaleFontSizeByDpi(SEGMENT_PROFILE_MESSAGE_FONT_SIZE, dpi, DpiScaleModule.DESIGN_DPI_192)
        title.Font = CreateChartFont(messageFontSize)

        ChtSegmentProfile.Titles.Add(title)

    End Sub

    ''' <summary>
    ''' The result always lies within [calcFirstDistanceM, calcLastDistanceM].
    ''' </summary>
    Private Function GetValidDisplayStartDistance(ByVal calcFirstDistanceM As Double, ByVal calcLastDistanceM As Double) As Double

        'Use the calculated data start when no display range is specified.
        Dim firstDistanceM As Double = _displayStartDistanceM
        If (firstDistanceM < 0) Then
            firstDistanceM = calcFirstDistanceM
        End If

        '開始位置が計算範囲に収まるようにする。
        If (firstDistanceM < calcFirstDistanceM) Then
            firstDistanceM = calcFirstDistanceM
        End If
        If (firstDistanceM > calcLastDistanceM) Then
            firstDistanceM = calcLastDistanceM
        End If

        '開始位置を返す。
        Return firstDistanceM

    End Function

    ''' <summary>
    ''' The result is clamped like the start, so it can equal the start and give an empty range.
    ''' </summary>
    Private Function GetValidDisplayEndDistance(ByVal calcFirstDistanceM As Double, ByVal calcLastDistanceM As Double) As Double

        'Use the calculated data end when no display range is specified.
        Dim lastDistanceM As Double = _displayEndDistanceM
        If (lastDistanceM < 0) Then
            lastDistanceM = calcLastDistanceM
        End If

        '終了位置が計算範囲に収まるようにする。
        If (lastDistanceM < calcFirstDistanceM) Then
            lastDistanceM = calcFirstDistanceM
        End If
        If (lastDistanceM > calcLastDistanceM) Then
            lastDistanceM = calcLastDistanceM
        End If

        '終了位置を返す。
        Return lastDistanceM

    End Function

    Private Sub AdjustDisplayDistanceRange(ByVal calcFirstDistanceM As Double,
                                           ByVal calcLastDistanceM As Double,
                                           ByRef firstDistanceM As Double,
                                           ByRef lastDistanceM As Double)

        'Get the display distance range.
        Dim displayRangeDistanceM As Double = lastDistanceM - firstDistanceM

        'データが無ければ抜ける。
        If displayRangeDistanceM <= 0 Then Exit Sub

        '全距離を 1000m で除して km に変換し、軸間隔単位に切り上げる。
        Dim displayRangeKm As Double = RoundUpAxisValue(displayRangeDistanceM / 1000.0, SEGMENT_PROFILE_DISTANCE_AXIS_INTERVAL_KM)

        '切り上げた距離[m]を求める。
        Dim roundedDisplayRangeDistanceM As Double = displayRangeKm * 1000.0

        'No extension is required when already equal to or longer than the calculated range.
        If roundedDisplayRangeDistanceM <= displayRangeDistanceM Then
            Exit Sub
        End If

        '追加が必要な距離を求める。
        Dim extraDistanceM As Double = roundedDisplayRangeDistanceM - displayRangeDistanceM

        ' 終了側の表示範囲を拡張する。
        If (lastDistanceM + extraDistanceM <= calcLastDistanceM) Then
            lastDistanceM = lastDistanceM + extraDistanceM
            Exit Sub
        End If

        ' 開始側の表示範囲を拡張する。
        If (firstDistanceM - extraDistanceM >= calcFirstDistanceM) Then
            firstDistanceM = firstDistanceM - extraDistanceM
            Exit Sub
        End If

        ' 足りない場合、両側に分けて拡張する。
        Dim firstShift As Double = Math.Min(extraDistanceM, firstDistanceM - calcFirstDistanceM)
        firstDistanceM = firstDistanceM - firstShift
        extraDistanceM = extraDistanceM - firstShift
        If (extraDistanceM > 0 AndAlso lastDistanceM + extraDistanceM <= calcLastDistanceM) Then
            lastDistanceM = lastDistanceM + extraDistanceM
        End If

    End Sub

    Private Function BuildDistanceRangePoints(ByVal sourcePoints As List(Of T_SEGMENT_PROFILE_POINT),
                                        ByVal firstDistanceM As Double,
                                        ByVal lastDistanceM As Double,
                                        ByVal sampleIntervalM As Double) As List(Of T_SEGMENT_PROFILE_POINT)

        'データが無ければ抜ける。
        If (sourcePoints Is Nothing) Then Return Nothing
        If (sourcePoints.Count < 2) Then Return Nothing

        'データが無ければ抜ける。
        If (sampleIntervalM <= 0) Then Return Nothing
        If (lastDistanceM <= firstDistanceM) Then Return Nothing

        'Create the display point list.
        Dim rangedPoints As New List(Of T_SEGMENT_PROFILE_POINT)

        '指定距離の間隔で点を生成する。
        For distanceM As Double = firstDistanceM To lastDistanceM Step sampleIntervalM
            'データを生成する。
            Dim rangedPoint As New T_SEGMENT_PROFILE_POINT()
            rangedPoint.DistanceM = distanceM
            rangedPoint.ElevationM = GetElevationAtDistanceFromPoints(sourcePoints, distanceM)
            rangedPoint.SlopePercent = GetSlopeAtDistanceFromPoints(sourcePoints, distanceM)
            '点列にデータを追加する。
            rangedPoints.Add(rangedPoint)
        Next distanceM

        'データが無ければ抜ける。
        If (rangedPoints.Count <= 0) Then Return Nothing

        'データの最後が終了位置まで無ければ補間する。
        If rangedPoints(rangedPoints.Count - 1).DistanceM < lastDistanceM Then
            '最後の点を生成する。
            Dim rangedPoint As New T_SEGMENT_PROFILE_POINT()
            rangedPoint.DistanceM = lastDistanceM
            rangedPoint.ElevationM = GetElevationAtDistanceFromPoints(sourcePoints, lastDistanceM)
            rangedPoint.SlopePercent = GetSlopeAtDistanceFromPoints(sourcePoints, lastDistanceM)
            '点列にデータを追加する。
            rangedPoints.Add(rangedPoint)
        End If

        'Return the requested point list.
        Return rangedPoints

    End Function

    Private Sub DrawElevationBandSeries(ByVal displayPoints As List(Of T_SEGMENT_PROFILE_POINT), ByVal baseElevationM As Double)

        'Return when there is no grade-band data to draw.
        If displayPoints Is Nothing Then Exit Sub
        If displayPoints.Count < 2 Then Exit Sub
        If _gradeBandSegments Is Nothing Then Exit Sub
        If _gradeBandSegments.Count <= 0 Then Exit Sub

        'Create elevation band series for grades.
        Dim serialIndex As Integer = 0
        For Each band As T_GRADE_BAND_SEGMENT In _gradeBandSegments

            'Create one area series per grade-band segment.
            Dim gradeBand As New Series("ElevationBand" & serialIndex.ToString)

            'Configure the chart area.
            gradeBand.ChartArea = CHART_AREA_SEGMENT

            'Configure as a filled area chart.
            gradeBand.ChartType = SeriesChartType.Area

            'Apply the grade-band color with transparency.
            gradeBand.Color = Color.FromArgb(SEGMENT_PROFILE_ELEVATION_FILL_ALPHA, GetGradeBandColor(band.GradePercent))

            'Disable the area outline.
            gradeBand.BorderWidth = 0

            '凡例には表示しない。
            gradeBand.IsVisibleInLegend = False

            'Add the band start node.
            AddElevationBandPoint(gradeBand, band.StartDistanceM, baseElevationM, displayPoints)

            'Add all points inside the band.
            For Each displayPoint As T_SEGMENT_PROFILE_POINT In displayPoints
                If displayPoint.DistanceM <= band.StartDistanceM Then
                    Continue For
                End If
                If displayPoint.DistanceM >= band.EndDistanceM Then
                    Continue For
                End If

                AddElevationBandPoint(gradeBand, displayPoint.DistanceM, baseElevationM, displayPoints)

            Next displayPoint

            'Add the band end node.
            AddElevationBandPoint(gradeBand, band.EndDistanceM, baseElevationM, displayPoints)

            'Add only series that satisfy area-chart requirements.
            If gradeBand.Points.Count >= 2 Then
                ChtSegmentProfile.Series.Add(gradeBand)
            End If

            'Increment the generated series number.
            serialIndex += 1

        Next band

    End Sub

    ''' <summary>
    ''' Elevation is interpolated from the list passed in, not from _profilePoints, so band edges
    ''' follow the drawn line.
    ''' </summary>
    Private Sub AddElevationBandPoint(ByVal series As Series, ByVal distanceM As Double, ByVal baseElevationM As Double, ByVal displayPoints As List(Of T_SEGMENT_PROFILE_POINT))

        'X軸の数値を計算する。
        Dim x As Double = (distanceM - _displayFirstDistanceM) / 1000

        '標高を取得する。
        Dim elevationM As Double = GetElevationAtDistanceFromPoints(displayPoints, distanceM)

        'Add the detail node.
        series.Points.AddXY(x, elevationM)

    End Sub

    ''' <summary>
    ''' The line uses the same km offset as the bands, and no points are clipped to the axis here.
    ''' </summary>
    Private Sub DrawElevationLineSeries(ByVal displayPoints As List(Of T_SEGMENT_PROFILE_POINT))

        'Return when there is no display elevation data to draw.
        If displayPoints Is Nothing Then Exit Sub
        If displayPoints.Count < 2 Then Exit Sub

        'Create elevation series.
        Dim elevationSeries As New Series(SERIES_ELEVATION)

        '--------------------------------------------------------------------------------
        'Setting the line chart.
        '--------------------------------------------------------------------------------

        'Configure the chart area.
        elevationSeries.ChartArea = CHART_AREA_SEGMENT

        'Configure as a line chart.
        elevationSeries.ChartType = SeriesChartType.Line
        elevationSeries.BorderWidth = 3
        elevationSeries.Color = Color.SteelBlue

        '凡例には表示しない。
        elevationSeries.IsVisibleInLegend = False

        '--------------------------------------------------------------------------------
        'エレベーションの折れ線をプロットする。
        '--------------------------------------------------------------------------------

        'Add all elevation points.
        For Each displayPoint As T_SEGMENT_PROFILE_POINT In displayPoints

            'X軸の数値を計算する。
            Dim x As Double = (displayPoint.DistanceM - _displayFirstDistanceM) / 1000

            '指定座標点にデータを追加する。
            elevationSeries.Points.AddXY(x, displayPoint.ElevationM)

        Next displayPoint

        '--------------------------------------------------------------------------------
        'チャートに取りつける。
        '--------------------------------------------------------------------------------

        'Add the configured series to the chart.
        ChtSegmentProfile.Series.Add(elevationSeries)

    End Sub

    'Split the display range into grade-band segments.
    Private Function BuildGradeBandSegments(ByVal firstDistanceM As Double,
                                            ByVal lastDistanceM As Double,
                                            ByVal displayPoints As List(Of T_SEGMENT_PROFILE_POINT)) As List(Of T_GRADE_BAND_SEGMENT)

        'データが無ければ抜ける。
        If _gradeLabelIntervalM <= 0 Then Return Nothing
        If displayPoints Is Nothing Then Return Nothing
        If displayPoints.Count < 2 Then Return Nothing

        'Get the band interval.
        Dim intervalM As Double = _gradeLabelIntervalM
        If intervalM <= 0 Then Return Nothing

        'Create the band list.
        Dim bandSegments As New List(Of T_GRADE_BAND_SEGMENT)

        Dim startDistanceM As Double = firstDistanceM
        Do While startDistanceM < lastDistanceM

            '区間の終了位置を求める。
            Dim endDistanceM As Double = startDistanceM + intervalM
            If endDistanceM > lastDistanceM Then
                endDistanceM = lastDistanceM
            End If

            Dim bandDistanceM As Double = endDistanceM - startDistanceM
            If bandDistanceM <= 0 Then
                Exit Do
            End If

            'Skip a final band shorter than half the interval.
            If bandDistanceM >= intervalM * 0.5 Then
                Dim band As New T_GRADE_BAND_SEGMENT()
                band.StartDistanceM = startDistanceM
                band.EndDistanceM = endDistanceM
                band.GradePercent = GetAverageSlopeAtDistanceRange(displayPoints, startDistanceM, endDistanceM)
                bandSegments.Add(band)
            End If

            'Move to the next band.
            startDistanceM = startDistanceM + intervalM

        Loop

        Return bandSegments

    End Function

    ''' <summary>
    ''' Returns the length-weighted mean slope over the range, sampled every 50 m. It returns NaN
    ''' for fewer than 2 points, a zero-width range, or no usable piece.
    ''' </summary>
    Private Function GetAverageSlopeAtDistanceRange(ByVal sourcePoints As List(Of T_SEGMENT_PROFILE_POINT),
                                                    ByVal startDistanceM As Double,
                                                    ByVal endDistanceM As Double) As Double

        'エレベーションデータが無ければ抜ける。
        If sourcePoints Is Nothing Then Return Double.NaN
        If sourcePoints.Count < 2 Then Return Double.NaN

        '幅の無い区間は集計不能なので抜ける。
        If endDistanceM <= startDistanceM Then Return Double.NaN

        'Get the sampling interval.
        Dim intervalM As Double = SEGMENT_PROFILE_ELEVATION_SAMPLE_INTERVAL_M
        If intervalM <= 0 Then
            intervalM = SEGMENT_PROFILE_ELEVATION_SAMPLE_INTERVAL_M
        End If

        'Accumulate slope*distance and total distance.
        Dim slopeDistanceSum As Double = 0
        Dim distanceSum As Double = 0

        Dim rangeStartDistanceM As Double = startDistanceM
        ' The slope at each piece's start is carried over from the previous piece's end, so each
        ' distance is looked up once.
        Dim rangeStartSlopePercent As Double = GetSlopeAtDistanceFromPoints(sourcePoints, rangeStartDistanceM)

        ' The range is cut into 50 m pieces from startDistanceM. The loop stops before
        ' endDistanceM, and the remainder is added after it, so the last piece is never zero
        ' length. Example: 0 to 120 m gives 0-50, 50-100 and 100-120.
        Dim rangeEndDistanceM As Double = startDistanceM + intervalM
        Do While rangeEndDistanceM < endDistanceM

            'Get the slope at the current end distance.
            Dim rangeEndSlopePercent As Double = GetSlopeAtDistanceFromPoints(sourcePoints, rangeEndDistanceM)

            'Add the current interval using the average slope.
            AddSlopeAverageSegment(rangeStartDistanceM,
                                   rangeEndDistanceM,
                                   rangeStartSlopePercent,
                                   rangeEndSlopePercent,
                                   slopeDistanceSum,
                                   distanceSum)

            'Move to the next interval.
            rangeStartDistanceM = rangeEndDistanceM
            rangeStartSlopePercent = rangeEndSlopePercent
            rangeEndDistanceM = rangeEndDistanceM + intervalM

        Loop

        'Add the final interval.
        Dim finalSlopePercent As Double = GetSlopeAtDistanceFromPoints(sourcePoints, endDistanceM)
        AddSlopeAverageSegment(rangeStartDistanceM,
                               endDistanceM,
                               rangeStartSlopePercent,
                               finalSlopePercent,
                               slopeDistanceSum,
                               distanceSum)

        'Return invalid value when no distance was accumulated.
        If distanceSum <= 0 Then Return Double.NaN

        'Return the weighted average slope.
        Return slopeDistanceSum / distanceSum

    End Function

    Private Sub AddSlopeAverageSegment(ByVal startDistanceM As Double,
                                       ByVal endDistanceM As Double,
                                       ByVal startSlope As Double,
                                       ByVal endSlope As Double,
                                       ByRef sumSlopeDistance As Double,
                                       ByRef sumDistance As Double)

        'Return when distance is invalid.
        Dim distanceM As Double = endDistanceM - startDistanceM
        If distanceM <= 0 Then Exit Sub
        ' A piece with a NaN end is left out of both sums, so it does not pull the average toward
        ' zero. If every piece is left out, distanceSum stays 0 and the caller gets NaN.
        If Double.IsNaN(startSlope) Then Exit Sub
        If Double.IsNaN(endSlope) Then Exit Sub

        'Accumulate average slope multiplied by distance.
        sumSlopeDistance = sumSlopeDistance + (startSlope + endSlope) / 2 * distanceM
        sumDistance = sumDistance + distanceM

    End Sub

    'Create average-slope points at the midpoint of each detail interval.
    Private Function BuildGradeDetailPoints(ByVal sourcePoints As List(Of T_SEGMENT_PROFILE_POINT),
                                            ByVal firstDistanceM As Double,
                                            ByVal lastDistanceM As Double,
                                            ByVal intervalM As Double) As List(Of T_SEGMENT_PROFILE_POINT)

        'データが無ければ抜ける。
        If sourcePoints Is Nothing Then Return Nothing
        If sourcePoints.Count < 2 Then Return Nothing
        If intervalM <= 0 Then Return Nothing
        If lastDistanceM <= firstDistanceM Then Return Nothing

        'Create the detail point list.
        Dim detailPoints As New List(Of T_SEGMENT_PROFILE_POINT)

        Dim startDistanceM As Double = firstDistanceM
        Do While startDistanceM < lastDistanceM

            '区間の終了位置を求める。
            Dim endDistanceM As Double = startDistanceM + intervalM
            If endDistanceM > lastDistanceM Then
                endDistanceM = lastDistanceM
            End If

            Dim rangeDistanceM As Double = endDistanceM - startDistanceM
            If rangeDistanceM <= 0 Then
                Exit Do
            End If

            'Skip a final interval shorter than half the interval.
            If rangeDistanceM >= intervalM * 0.5 Then
                ' Each point sits at its interval's midpoint. ElevationM is left at 0, and only
                ' SlopePercent is plotted.
                Dim detailPoint As New T_SEGMENT_PROFILE_POINT()
                detailPoint.DistanceM = (startDistanceM + endDistanceM) / 2
                detailPoint.ElevationM = 0
                detailPoint.SlopePercent = GetAverageSlopeAtDistanceRange(sourcePoints, startDistanceM, endDistanceM)
                detailPoints.Add(detailPoint)
            End If

            'Move to the next interval.
            startDistanceM = startDistanceM + intervalM

        Loop

        Return detailPoints

    End Function

    ''' <summary>
    ''' AxisY2 is disabled first, so it stays hidden when no finite slope exists. It is enabled only
    ''' after both bounds are known.
    ''' </summary>
    Private Sub ConfigureGradeAxis(ByVal area As ChartArea, ByVal gradeDetailPoints As List(Of T_SEGMENT_PROFILE_POINT))

        '必要条件が欠落していれば抜ける。
        If area Is Nothing Then Exit Sub

        'Disable the slope axis until the slope range is known.
        area.AxisY2.Enabled = AxisEnabled.False

        'データが無ければ抜ける。
        If gradeDetailPoints Is Nothing Then Exit Sub
        If gradeDetailPoints.Count <= 0 Then Exit Sub

        '勾配の高低（範囲）を把握する。
        Dim slopePercentMin As Double = Double.MaxValue
        Dim slopePercentMax As Double = Double.MinValue

        'Find the range of grade detail points.
        For Each gradeDetailPoint As T_SEGMENT_PROFILE_POINT In gradeDetailPoints
            If Double.IsNaN(gradeDetailPoint.SlopePercent) Then Continue For
            If gradeDetailPoint.SlopePercent < slopePercentMin Then slopePercentMin = gradeDetailPoint.SlopePercent
            If gradeDetailPoint.SlopePercent > slopePercentMax Then slopePercentMax = gradeDetailPoint.SlopePercent
        Next gradeDetailPoint

        'データが無ければ抜ける。
        If slopePercentMin = Double.MaxValue Then Exit Sub
        ' When every detail slope is NaN the sentinels are untouched, and AxisY2 stays disabled as
        ' set above.
        If slopePercentMax = Double.MinValue Then Exit Sub

        '指定の間隔の範囲内にする。
        Dim slopePercentAxisMinimum As Double = RoundDownAxisValue(slopePercentMin - 1, SEGMENT_PROFILE_GRADE_AXIS_INTERVAL_PERCENT)
        ' At least 1 % of headroom is added on each side before snapping outward to 2 %. Example:
        ' -3.2 to 7.5 % gives floor(-4.2 / 2) * 2 = -6 and ceil(8.5 / 2) * 2 = 10.
        Dim slopePercentAxisMaximum As Double = RoundUpAxisValue(slopePercentMax + 1, SEGMENT_PROFILE_GRADE_AXIS_INTERVAL_PERCENT)

        '高さが無いものを除外する。
        If slopePercentAxisMaximum <= slopePercentAxisMinimum Then slopePercentAxisMaximum = slopePercentAxisMinimum + SEGMENT_PROFILE_GRADE_AXIS_INTERVAL_PERCENT

        'Apply the secondary axis for the slope scale.
        area.AxisY2.Enabled = AxisEnabled.True
        area.AxisY2.Minimum = slopePercentAxisMinimum
        area.AxisY2.Maximum = slopePercentAxisMaximum
        area.AxisY2.Interval = SEGMENT_PROFILE_GRADE_AXIS_INTERVAL_PERCENT

        'グリッド線は表示しない。
        area.AxisY2.MajorGrid.Enabled = False

    End Sub

    Private Sub DrawGradeLineSeries(ByVal gradeDetailPoints As List(Of T_SEGMENT_PROFILE_POINT))

        '勾配の座標データが有れば折れ線を描画する。
        If gradeDetailPoints Is Nothing Then Exit Sub
        If gradeDetailPoints.Count <= 0 Then Exit Sub

        'Create slope series.
        Dim gradeSeries As New Series(SERIES_GRADE_LINE)

        'Setting the line chart.
        gradeSeries.ChartArea = CHART_AREA_SEGMENT
        gradeSeries.ChartType = SeriesChartType.Line

        'Slope values belong to AxisY2 in the same area as Elevation.
        gradeSeries.YAxisType = AxisType.Secondary

        'Setting the line chart.
        gradeSeries.BorderWidth = 2
        gradeSeries.Color = Color.DarkOrange
        gradeSeries.MarkerStyle = MarkerStyle.None

        '凡例には表示しない。
        gradeSeries.IsVisibleInLegend = False

        '傾斜の折れ線をプロットする。
        For Each gradeDetailPoint As T_SEGMENT_PROFILE_POINT In gradeDetailPoints

            'X軸の数値を計算する。
            Dim x As Double = (gradeDetailPoint.DistanceM - _displayFirstDistanceM) / 1000

            '指定座標点にデータを追加する。
            If (Double.IsNaN(gradeDetailPoint.SlopePercent)) Then
                ' A NaN slope is kept as an empty point rather than dropped. The chart then treats
                ' that midpoint as missing, while the other points keep their X positions.
                Dim pointIndex As Integer = gradeSeries.Points.AddXY(x, 0.0)
                gradeSeries.Points(pointIndex).IsEmpty = True
            Else
                gradeSeries.Points.AddXY(x, gradeDetailPoint.SlopePercent)
            End If

        Next gradeDetailPoint

        '勾配の折れ線が構成できていれば、チャートに取りつける。
        If gradeSeries.Points.Count <= 0 Then Exit Sub
        ChtSegmentProfile.Series.Add(gradeSeries)

    End Sub

    ''' <summary>
    ''' The label area uses the same 0 to axisMaximumKm scale as the profile, so the labels line up
    ''' with the colour bands above.
    ''' </summary>
    Private Sub DrawGradeLabelSeries(ByVal totalDistanceM As Double, ByVal axisMaximumKm As Double)

        If _gradeBandSegments Is Nothing Then Exit Sub
        If _gradeBandSegments.Count <= 0 Then Exit Sub
        If totalDistanceM <= 0 Then Exit Sub

        Dim gradeArea As ChartArea = ChtSegmentProfile.ChartAreas(CHART_AREA_GRADE)
        gradeArea.AxisX.Minimum = 0
        gradeArea.AxisX.Maximum = axisMaximumKm
        gradeArea.AxisX.Interval = 1
        gradeArea.AxisX.IsMarginVisible = False
        gradeArea.AxisX.LabelStyle.IsEndLabelVisible = True
        gradeArea.AxisY.Minimum = 0
        gradeArea.AxisY.Maximum = 1

        Dim gradeLabelSeries As New Series(SERIES_GRADE_LABEL)
        gradeLabelSeries.ChartArea = CHART_AREA_GRADE
        ' The series is a Point series with no marker and a transparent colour, so only the labels
        ' at each band centre show. Y is fixed at 0 inside the 0-1 axis.
        gradeLabelSeries.ChartType = SeriesChartType.Point
        gradeLabelSeries.MarkerStyle = MarkerStyle.None
        gradeLabelSeries.Color = Color.Transparent
        gradeLabelSeries.IsVisibleInLegend = False
        gradeLabelSeries.LabelForeColor = Color.Black
        ' The font is copied from the grade area's axis label font, which
        ' ApplySlopeProfileChartDpi has already scaled. Later DPI changes find this series by
        ' SERIES_GRADE_LABEL.
        gradeLabelSeries.Font = New Font(gradeArea.AxisX.LabelStyle.Font.FontFamily,
                              gradeArea.AxisX.LabelStyle.Font.Size,
                              FontStyle.Regular)
        _chartFonts.Add(gradeLabelSeries.Font)
        ' Smart labels are off so labels are not moved away from their band centres.
        gradeLabelSeries.SmartLabelStyle.Enabled = False

        For Each band As T_GRADE_BAND_SEGMENT In _gradeBandSegments

            Dim xS As Double = (band.StartDistanceM - _displayFirstDistanceM) / 1000
            Dim xE As Double = (band.EndDistanceM - _displayFirstDistanceM) / 1000
            Dim xC As Double = (xS + xE) / 2

            Dim bandPoint As New DataPoint()
            bandPoint.SetValueXY(xC, 0.0)

            ' A band whose average slope is NaN keeps its point but shows no label.
            If Double.IsNaN(band.GradePercent) Then
                bandPoint.Label = ""
                bandPoint.ToolTip = ""
            Else
                bandPoint.Label = band.GradePercent.ToString("0.0") & "%"
                bandPoint.ToolTip = bandPoint.Label
            End If

            bandPoint.LabelForeColor = Color.Black

            gradeLabelSeries.Points.Add(bandPoint)

        Next band

        ChtSegmentProfile.Series.Add(gradeLabelSeries)

    End Sub


    'Create color-grade table.
    Private Shared Function CreateGradeBandRules() As T_GRADE_BAND_RULE()
        ' Each maxGradePercent value is an exclusive upper bound, and the Double.MaxValue entry catches
        ' every finite grade left over. The order of entries decides the colour lookup.
        Return New T_GRADE_BAND_RULE() {
            CreateGradeBandRule(maxGradePercent:=0.0, col:=Color.FromArgb(242, 242, 255), label:=Color.Black),
            CreateGradeBandRule(maxGradePercent:=2.5, col:=Color.FromArgb(160, 210, 255), label:=Color.Black),
            CreateGradeBandRule(maxGradePercent:=5.0, col:=Color.FromArgb(33, 140, 255), label:=Color.Black),
            CreateGradeBandRule(maxGradePercent:=10.0, col:=Color.FromArgb(250, 230, 150), label:=Color.Black),
            CreateGradeBandRule(maxGradePercent:=15.0, col:=Color.FromArgb(250, 245, 0), label:=Color.Black),
            CreateGradeBandRule(maxGradePercent:=20.0, col:=Color.FromArgb(255, 170, 0), label:=Color.White),
            CreateGradeBandRule(maxGradePercent:=25.0, col:=Color.FromArgb(255, 40, 0), label:=Color.White),
            CreateGradeBandRule(maxGradePercent:=30.0, col:=Color.FromArgb(170, 0, 170), label:=Color.White),
            CreateGradeBandRule(maxGradePercent:=Double.MaxValue, col:=Color.FromArgb(12, 0, 12), label:=Color.White)
        }
    End Function

    '勾配帯の規則を生成する。
    Private Shared Function CreateGradeBandRule(ByVal maxGradePercent As Double, ByVal col As Color, ByVal label As Color) As T_GRADE_BAND_RULE

        Dim rule As T_GRADE_BAND_RULE = New T_GRADE_BAND_RULE()

        rule.MaxGradePercent = maxGradePercent
        rule.BandColor = col
        rule.LabelColor = label

        Return rule

    End Function

    ''' <summary>
    ''' NaN maps to gray, and any finite grade gets the first ascending rule it is below.
    ''' </summary>
    Private Function GetGradeBandColor(ByVal gradePercent As Double) As Color
        If Double.IsNaN(gradePercent) Then Return Color.Gray

        For Each gradeRule As T_GRADE_BAND_RULE In GRADE_BAND_RULES
            ' GRADE_BAND_RULES is scanned in order and the first rule whose MaxGradePercent is
            ' above the grade wins, so the table must stay in ascending order. Negative grades
            ' take the first rule (< 0.0). Example: 7.3 % matches the 10.0 rule.
            If gradePercent < gradeRule.MaxGradePercent Then Return gradeRule.BandColor
        Next gradeRule

        ' Reached only for a grade not below Double.MaxValue, such as positive infinity.
        Return Color.Black
    End Function

    Private Function GetGradeBandLabelColor(ByVal gradePercent As Double) As Color

        If (Double.IsNaN(gradePercent)) Then Return Color.Black

        For Each rule As T_GRADE_BAND_RULE In GRADE_BAND_RULES
            If gradePercent < rule.MaxGradePercent Then Return rule.LabelColor
        Next rule

        Return Color.White
    End Function

    'Round down axis value to the selected interval.
    Private Function RoundDownAxisValue(ByVal value As Double, ByVal interval As Double) As Double
        If interval <= 0 Then Return value

        ' Math.Floor rounds toward negative infinity, so negative values move away from zero.
        ' Example: -4.2 at 2 gives -6. An interval of 0 or less returns the value unchanged.
        Return Math.Floor(value / interval) * interval
    End Function

    'Round up axis value to the selected interval.
    Private Function RoundUpAxisValue(ByVal value As Double, ByVal interval As Double) As Double
        If interval <= 0 Then Return value

        ' Math.Ceiling mirrors RoundDownAxisValue. Example: 8.5 at 2 gives 10.
        Return Math.Ceiling(value / interval) * interval
    End Function

    'Create dense display points from grouped elevation runs.
    Private Function BuildDisplayElevationPoints(
        ByVal sourcePoints As List(Of T_SEGMENT_PROFILE_POINT),
        ByVal sampleIntervalM As Double,
        ByVal stepThresholdM As Double
    ) As List(Of T_SEGMENT_PROFILE_POINT)

        ' The source is resampled every sampleIntervalM from its first distance. Elevation comes
        ' from the runs and slope from the source points. Example: 0 to 1230 m at 50 m gives 0, 50
        ' ... 1200, and 1230 is then appended.
        If sourcePoints Is Nothing Then Return Nothing
        If sourcePoints.Count < 2 Then Return Nothing
        If sampleIntervalM <= 0 Then Return Nothing

        '丸められていない標高の連続データをグループ化する。
        Dim elevationRuns As List(Of T_ELEVATION_RUN) = BuildElevationRuns(sourcePoints, stepThresholdM)

        'Abort when optimization failed.
        If elevationRuns Is Nothing Then Return Nothing
        If elevationRuns.Count <= 0 Then Return Nothing

        'Create the upsampled display points.
        Dim displayPoints As New List(Of T_SEGMENT_PROFILE_POINT)

        '補間したい距離を設定する。
        Dim firstDistanceM As Double = sourcePoints(0).DistanceM
        Dim lastDistanceM As Double = sourcePoints(sourcePoints.Count - 1).DistanceM

        'Abort when there is no valid distance range.
        If lastDistanceM <= firstDistanceM Then Return Nothing

        'Create points at each sample interval.
        For distanceM As Double = firstDistanceM To lastDistanceM Step sampleIntervalM

            Dim displayPoint As New T_SEGMENT_PROFILE_POINT()

            '元の Distance 値そのままを使う。
            displayPoint.DistanceM = distanceM

            '指定距離を含む標高連続区間の値を使う。
            displayPoint.ElevationM = GetStepElevationAtDistance(elevationRuns, distanceM)

            '区間勾配は指定距離の線形補間で作る。
            displayPoint.SlopePercent = GetSlopeAtDistanceFromPoints(sourcePoints, distanceM)

            displayPoints.Add(displayPoint)

        Next distanceM

        'Abort when no display point data remains.
        If displayPoints.Count <= 0 Then Return Nothing

        '最後の座標値が欠落している場合、終了位置に点を追加する。
        If displayPoints(displayPoints.Count - 1).DistanceM < lastDistanceM Then

            Dim lastPoint As New T_SEGMENT_PROFILE_POINT()

            '元の Distance 値そのままを使う。
            lastPoint.DistanceM = lastDistanceM

            '標高は、その距離が属する連続区間の標高。
            lastPoint.ElevationM = GetStepElevationAtDistance(elevationRuns, lastDistanceM)

            '区間勾配は指定距離の線形補間で作る。
            lastPoint.SlopePercent = GetSlopeAtDistanceFromPoints(sourcePoints, lastDistanceM)

            displayPoints.Add(lastPoint)

        End If

        Return displayPoints

    End Function

    'Create grouped elevation runs from the original rounded data.
    Private Function BuildElevationRuns(
        ByVal sourcePoints As List(Of T_SEGMENT_PROFILE_POINT),
        ByVal stepThresholdM As Double
    ) As List(Of T_ELEVATION_RUN)

        ' Runs need points sorted by DistanceM. Each run's elevation is that of its first point,
        ' and its end is the last point that stayed within the threshold.
        If sourcePoints Is Nothing Then Return Nothing
        If sourcePoints.Count <= 0 Then Return Nothing

        'Create elevation run list.
        Dim elevationRuns As New List(Of T_ELEVATION_RUN)

        Dim runElevationM As Double = sourcePoints(0).ElevationM
        Dim runStartDistanceM As Double = sourcePoints(0).DistanceM

        'Create run from elevation value groups.
        For pointIndex As Integer = 1 To sourcePoints.Count - 1

            ' A run continues while each point stays within stepThresholdM of the run's first
            ' elevation, not of its neighbour. Slow drift therefore still starts a new run once it
            ' adds up. Example with 0.1 m: 100.00, 100.05, 100.08 stay in one run at 100.00, and
            ' 100.20 starts the next run.
            If Math.Abs(sourcePoints(pointIndex).ElevationM - runElevationM) > stepThresholdM Then

                'Add one finished elevation run.
                Dim elevationRun As New T_ELEVATION_RUN()
                elevationRun.StartDistanceM = runStartDistanceM
                elevationRun.EndDistanceM = sourcePoints(pointIndex - 1).DistanceM
                elevationRun.ElevationM = runElevationM
                elevationRuns.Add(elevationRun)

                'Start the next elevation run.
                runElevationM = sourcePoints(pointIndex).ElevationM
                runStartDistanceM = sourcePoints(pointIndex).DistanceM

            End If

        Next pointIndex

        'Add the final elevation run.
        Dim lastElevationRun As New T_ELEVATION_RUN()
        ' The final run is always added, so at least one run exists for a list with one or more
        ' points.
        lastElevationRun.StartDistanceM = runStartDistanceM
        lastElevationRun.EndDistanceM = sourcePoints(sourcePoints.Count - 1).DistanceM
        lastElevationRun.ElevationM = runElevationM
        elevationRuns.Add(lastElevationRun)

        Return elevationRuns

    End Function

    'Get elevation from step-like elevation runs.
    Private Function GetStepElevationAtDistance(
        ByVal elevationRuns As List(Of T_ELEVATION_RUN),
        ByVal distanceM As Double
    ) As Double

        ' No runs gives elevation 0. Distances at or before the first run, or after the last run
        ' start, take the end run's elevation.
        If elevationRuns Is Nothing Then Return 0
        If elevationRuns.Count <= 0 Then Return 0

        'Keep the first elevation before the first run.
        If distanceM <= elevationRuns(0).StartDistanceM Then
            Return elevationRuns(0).ElevationM
        End If

        '連続区間の開始点の間で線形補間する。
        For runIndex As Integer = 0 To elevationRuns.Count - 2

            Dim startDistanceM As Double = elevationRuns(runIndex).StartDistanceM
            Dim endDistanceM As Double = elevationRuns(runIndex + 1).StartDistanceM

            If distanceM >= startDistanceM AndAlso distanceM <= endDistanceM Then

                Dim totalDistanceM As Double = endDistanceM - startDistanceM

                ' A zero gap between run starts returns the earlier run to avoid dividing by zero.
                If totalDistanceM <= 0 Then Return elevationRuns(runIndex).ElevationM

                Dim rate As Double = (distanceM - startDistanceM) / totalDistanceM

                ' Despite the name, this is a linear ramp between the start points of neighbouring
                ' runs, not a step. Example: runs starting at 0 m (100 m) and 200 m (102 m) give
                ' 100 + 2 * 50 / 200 = 100.5 m at 50 m.
                Return elevationRuns(runIndex).ElevationM + (elevationRuns(runIndex + 1).ElevationM - elevationRuns(runIndex).ElevationM) * rate

            End If

        Next runIndex

        'Keep the last elevation after the final run.
        Return elevationRuns(elevationRuns.Count - 1).ElevationM

    End Function

    'Calculate slope at a distance from the original slope data.
    Private Function GetSlopeAtDistanceFromPoints(ByVal sourcePoints As List(Of T_SEGMENT_PROFILE_POINT), ByVal distanceM As Double) As Double

        ' Points must be in ascending DistanceM, and each call scans from the first pair.
        ' Distances before the first point or after the last take that end's slope.
        If sourcePoints Is Nothing Then Return Double.NaN
        If sourcePoints.Count <= 0 Then Return Double.NaN

        '最初の点より前。
        If (distanceM <= sourcePoints(0).DistanceM) Then
            Return sourcePoints(0).SlopePercent
        End If

        For pointIndex As Integer = 0 To sourcePoints.Count - 2

            Dim pointA As T_SEGMENT_PROFILE_POINT = sourcePoints(pointIndex)
            Dim pointB As T_SEGMENT_PROFILE_POINT = sourcePoints(pointIndex + 1)

            If (distanceM >= pointA.DistanceM AndAlso distanceM <= pointB.DistanceM) Then

                If (Double.IsNaN(pointA.SlopePercent) AndAlso Double.IsNaN(pointB.SlopePercent)) Then
                    Return Double.NaN
                End If

                ' When only one side is NaN, the other side's slope is used unchanged rather than
                ' interpolated.
                If (Double.IsNaN(pointA.SlopePercent)) Then
                    Return pointB.SlopePercent
                End If

                If (Double.IsNaN(pointB.SlopePercent)) Then
                    Return pointA.SlopePercent
                End If

                Dim totalDistanceM As Double = pointB.DistanceM - pointA.DistanceM
                ' Duplicate distances make a zero-width pair, and the first point's slope is
                ' returned to avoid dividing by zero.
                If (totalDistanceM <= 0) Then
                    Return pointA.SlopePercent
                End If

                Dim rate As Double = (distanceM - pointA.DistanceM) / totalDistanceM
                Return pointA.SlopePercent + (pointB.SlopePercent - pointA.SlopePercent) * rate

            End If

        Next pointIndex

        Return sourcePoints(sourcePoints.Count - 1).SlopePercent

    End Function


    'Get elevation at a distance by linear interpolation.
    Private Function GetElevationAtDistance(ByVal distanceM As Double) As Double

        Return GetElevationAtDistanceFromPoints(_profilePoints, distanceM)

    End Function

    'Get elevation at a distance by linear interpolation.
    Private Function GetElevationAtDistanceFromPoints(ByVal sourcePoints As List(Of T_SEGMENT_PROFILE_POINT), ByVal distanceM As Double) As Double

        'データが無ければ抜ける。
        If sourcePoints Is Nothing Then Return 0
        ' A missing or empty list gives elevation 0. Distances outside the data take the nearest
        ' end's elevation, and a zero-width pair returns its first point.
        If sourcePoints.Count <= 0 Then Return 0

        '最初の標高より前の座標の場合。
        If (distanceM <= sourcePoints(0).DistanceM) Then
            Return sourcePoints(0).ElevationM
        End If

        '各座標値について調べる。
        For i As Integer = 0 To sourcePoints.Count - 2
            Dim currentPoint As T_SEGMENT_PROFILE_POINT = sourcePoints(i)
            Dim nextPoint As T_SEGMENT_PROFILE_POINT = sourcePoints(i + 1)
            If (distanceM >= currentPoint.DistanceM AndAlso distanceM <= nextPoint.DistanceM) Then
                Dim totalDistanceM As Double = nextPoint.DistanceM - currentPoint.DistanceM
                If (totalDistanceM <= 0) Then
                    Return currentPoint.ElevationM
                End If
                Dim rate As Double = (distanceM - currentPoint.DistanceM) / totalDistanceM
                Return currentPoint.ElevationM + (nextPoint.ElevationM - currentPoint.ElevationM) * rate
            End If
        Next i

        'Keep the last elevation.
        Return sourcePoints(sourcePoints.Count - 1).ElevationM

    End Function

    Private Sub frmSlopeProfile_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing

        Dim closereason As CloseReason = e.CloseReason

        CM.DebOut("[FRM][CLO][ING][SLP]", CM.LVL_DEBUG)

        ' An explicit app exit or a system or owner close always lets the form close. FormClosed
        ' then clears MainForm.slopeForm.
        If (isAppExit) OrElse
           (closereason = CloseReason.ApplicationExitCall) OrElse
           (closereason = CloseReason.FormOwnerClosing) OrElse
           (closereason = CloseReason.MdiFormClosing) OrElse
           (closereason = CloseReason.TaskManagerClosing) OrElse
           (closereason = CloseReason.WindowsShutDown) Then
            'アプリケーションが終了可能な場合。
            CM.DebOut("[FRM][CLO][SLP]", CM.LVL_DEBUG)
            e.Cancel = False
            Exit Sub
        End If

        If (closereason = CloseReason.UserClosing) Then
            'ユーザーが閉じようとした場合。
            CM.DebOut("[FRM][CLO][SLP][×]", CM.LVL_DEBUG)

            'クローズ可能かどうか問い合わせる。
            If (ConfirmDialogs.ConfirmClose() = False) Then
                'クローズしない場合。
                e.Cancel = True
                Exit Sub
            End If

            '隠蔽する。
            e.Cancel = True
            Me.Hide()
        Else
            'その他の要因で閉じようとした場合。
            CM.DebOut("[FRM][CLO][SLP]", CM.LVL_DEBUG)
            ' Any other reason closes the form for real.
            e.Cancel = False
        End If

    End Sub

    Private Sub frmSlopeProfile_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        ' MainForm must be set, because it is dereferenced here. The constructor is the only place
        ' that sets it.
        MainForm.slopeForm = Nothing
        CM.DebOut("[FRM][CLO][END][SLP]", CM.LVL_INFO)
    End Sub

End Class
