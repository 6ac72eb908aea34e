' Builds an extended statistics table for the main window's track list, with one row each for the
' whole track, the walk range, the current selection, the map's checked segments and every
' rendered color segment. Requests from other windows only mark the table dirty and start a short
' timer. The tick runs BuildStatsExt, which computes each row through CalculateStatsExtRow and
' ComputeStatsCore and merges the rows into lvwStats by key. The walk and checked-segment rows can
' also be refreshed one at a time through ApplyStatsExtRow. Eight column groups share
' statsExtColumnRanges for hiding, coloring, a label strip above the list and INI persistence.
Option Strict On
Option Explicit On
Option Infer On

Imports Turbo_GPX.frmMain


Partial Public Class frmStatsExt
    ''' <summary>
    ''' Source of every row: lvwGpx supplies the points, mapForm the segments and walkForm the walk
    ''' range. The build path dereferences it without a null check, so it must be set before any
    ''' update runs; the constructor sets it.
    ''' </summary>
    Public MainForm As frmMain
    ''' <summary>
    ''' When True, update requests, rebuilds and walk updates return at once, and FormClosing lets
    ''' the form close instead of hiding it.
    ''' </summary>
    Public isAppExit As Boolean = False
    ''' <summary>
    ''' Outlier modes compared against MainForm.prmStats.OutlierMode in ApplyOutlierFilter. Any
    ''' other value falls through to Case Else and passes the cleaned list unchanged, like
    ''' OUTLIER_NONE.
    ''' </summary>
    Public Const OUTLIER_NONE As Integer = 0
    Public Const OUTLIER_IQR As Integer = 1
    Public Const OUTLIER_MAD As Integer = 2
    Public Const OUTLIER_ZSCORE As Integer = 3

    ''' <summary>
    ''' Debounce timer. InitializeStatsExtUpdates sets its interval, and its tick calls
    ''' FlushStatsExtUpdates, which stops it again, so each start produces at most one rebuild.
    ''' </summary>
    Private WithEvents timStatsExt As New Timer()
    ''' <summary>
    ''' Starts True so the first time the form becomes visible it builds. Only a completed
    ''' BuildStatsExt clears it. It is set again by each request and whenever the form is hidden.
    ''' </summary>
    Private statsExtDirty As Boolean = True
    ''' <summary>
    ''' While True, LayoutStatsExtGroupHeader returns at once and StatsExtColumnMenu_CheckedChanged
    ''' ignores check changes. Batch code can therefore change several groups and menu checks and
    ''' then lay out the header once.
    ''' </summary>
    Private statsExtLayoutBusy As Boolean
    ''' <summary>
    ''' False until InitializeStatsExtUpdates runs at the end of the constructor. Before that,
    ''' requests only mark the table dirty, and builds and visibility handling do nothing.
    ''' </summary>
    Private statsExtReady As Boolean
    ''' <summary>
    ''' The user's chosen visibility per column group, indexed like statsExtColumnRanges. For the
    ''' sensor groups 4..7 the preference survives while the sensor is absent and the columns are
    ''' forced hidden.
    ''' </summary>
    Private statsExtGroupVisible() As Boolean = {True, True, True, True, True, True, True, True}
    ''' <summary>
    ''' Sensor presence in the loaded data. Entries 0..3 correspond to column groups 4..7.
    ''' ApplyStatsExtSensorColumns fills them, and SetStatsExtColumnGroupVisible reads them.
    ''' </summary>
    Private statsExtSensorAvailable(3) As Boolean
    ''' <summary>
    ''' Walk range behind the current WALK row. UpdateStatsExtWalk compares against it to skip
    ''' unchanged ranges. A value of -1 means the last full build produced no WALK row.
    ''' </summary>
    Private statsExtWalkFirst As Integer = -1
    Private statsExtWalkLast As Integer = -1
    ''' <summary>
    ''' Set while SelectStatsExtSegment changes the selection from the map side, so
    ''' lvwStats_SelectedIndexChanged does not send the same selection back to the map.
    ''' </summary>
    Private statsExtSegmentLinkBusy As Boolean
    ''' <summary>
    ''' Serves both as the INI section name for column settings and as the AppInputBlocker key used
    ''' during a full build.
    ''' </summary>
    Private Const STATS_EXT_SECTION As String = "STATS_EXT"

    ''' <summary>
    ''' Column keys in display order. AddStatsExtColumn names column N after entry N. Each group's
    ''' INI key is the text before the dot of its first column, so "Speed.Avg" gives "Speed". There
    ''' are 31 entries, matching the 31 strings from GetStatsExtValues.
    ''' </summary>
    Private ReadOnly statsExtColumnKeys() As String = {"Reserved", "Name", "Range", "Distance", "Time", "Speed.Avg", "Speed.Min", "Speed.Max", "Elevation.Avg", "Elevation.Min", "Elevation.Max", "Gain.Total", "Gain.Avg", "Gain.Min", "Gain.Max", "Loss.Total", "Loss.Avg", "Loss.Min", "Loss.Max", "HeartRate.Avg", "HeartRate.Min", "HeartRate.Max", "Cadence.Avg", "Cadence.Min", "Cadence.Max", "Power.Avg", "Power.Min", "Power.Max", "AirTemp.Avg", "AirTemp.Min", "AirTemp.Max"}
    ''' <summary>
    ''' Last positive width of each of the 31 columns. A hidden column is 0 wide in the ListView but
    ''' keeps its width here, so showing the group restores it and SaveStatsExtColumns writes the
    ''' real width.
    ''' </summary>
    Private statsExtColumnWidths(30) As Integer
    ''' <summary>
    ''' True for columns hidden through their group. lvwStats_ColumnWidthChanging uses it to stop
    ''' the user from dragging such a column open.
    ''' </summary>
    Private statsExtColumnHidden(30) As Boolean
    ''' <summary>
    ''' One label per column group. LayoutStatsExtGroupHeader places each label over its group's
    ''' columns, and ApplyUiTextCurrent relabels it.
    ''' </summary>
    Private statsExtGroupHeaderLabels(7) As Label
    ''' <summary>
    ''' Holds a single "Columns" item whose eight checkable sub-items are indexed by group number.
    ''' ApplyStatsExtSensorColumns, LoadStatsExtColumns and SaveStatsExtColumns all rely on that
    ''' position.
    ''' </summary>
    Private statsExtColumnContextMenu As ContextMenuStrip
    ''' <summary>
    ''' Holds three items in a fixed order (copy, select all, clear selection). ApplyUiTextCurrent
    ''' relabels them by position.
    ''' </summary>
    Private statsExtRowContextMenu As ContextMenuStrip

    ''' <summary>
    ''' One table row, kept in the Tag of its ListViewItem. Key identifies the row across rebuilds:
    ''' "DATA", "WALK", "SELECT", "CHECKED_SEGMENTS" or "SEGMENT_n", where n counts from 0.
    ''' </summary>
    Private Class T_STATS_EXT_ROW
        Public Key As String
        Public Name As String
        Public Range As String = "-"
        ''' <summary>
        ''' List rows the table row covers. ComputeStatsCore takes them as given, and
        ''' GetStatsExtChkText scans them for group marks.
        ''' </summary>
        Public Indices() As Integer
        Public Stats As StatsResult
        ''' <summary>
        ''' Twelve slots, three per sensor, at sensor*3 + k with k = 0 for avg, 1 for min and 2 for
        ''' max. Power max, for example, sits at 2*3+2 = 8. The order matches columns 19..30.
        ''' </summary>
        Public Sensors(11) As Double
    End Class

    ''' <summary>
    ''' Statistics of one row. A NaN field means "not computed" and is shown as "-". Distance and
    ''' time start at zero and are also shown as "-" while they stay zero.
    ''' </summary>
    Private Class StatsResult
        Public Property TotalDistanceM As Double
        Public Property TotalTime As TimeSpan
        Public Property AvgSpeedKmh As Double = Double.NaN
        Public Property MinSpeedKmh As Double = Double.NaN
        Public Property MaxSpeedKmh As Double = Double.NaN
        Public Property AvgElev As Double = Double.NaN
        Public Property MinElev As Double = Double.NaN
        Public Property MaxElev As Double = Double.NaN
        Public Property ElevGain As Double = Double.NaN
        Public Property ElevLoss As Double = Double.NaN
        Public Property GainAvgSpeedKmh As Double = Double.NaN
        Public Property GainMinSpeedKmh As Double = Double.NaN
        Public Property GainMaxSpeedKmh As Double = Double.NaN
        Public Property LossAvgSpeedKmh As Double = Double.NaN
        Public Property LossMinSpeedKmh As Double = Double.NaN
        Public Property LossMaxSpeedKmh As Double = Double.NaN
    End Class

    ''' <summary>
    ''' Must run after SetupStatsExtContextMenu has created both menus, because both are added to
    ''' the component container here. statsExtReady is set last so that no timer starts before the
    ''' rest of setup.
    ''' </summary>
    Private Sub InitializeStatsExtUpdates()
        If components Is Nothing Then components = New System.ComponentModel.Container()
        components.Add(timStatsExt)
        components.Add(statsExtColumnContextMenu)
        components.Add(statsExtRowContextMenu)
        ' 150 ms gives a burst of change notifications time to arrive before the single rebuild
        ' that follows.
        timStatsExt.Interval = 150
        statsExtReady = True
    End Sub

    ''' <summary>
    ''' Cheap entry point for any change. While the form is hidden it only marks the table dirty,
    ''' and UpdateStatsExtVisibility starts the timer once the form is shown. Requests that arrive
    ''' while the timer is already running add no work, because one tick rebuilds everything.
    ''' </summary>
    Friend Sub RequestStatsExtUpdate()
        If Me.IsDisposed OrElse isAppExit Then Exit Sub
        statsExtDirty = True
        If statsExtReady AndAlso Me.Visible Then
            timStatsExt.Start()
        End If
    End Sub

    Private Sub frmStatsExt_VisibleChanged(sender As Object, e As EventArgs) Handles Me.VisibleChanged
        UpdateStatsExtVisibility()
    End Sub

    ''' <summary>
    ''' Hiding stops the timer and marks the table dirty. Changes made while the form is hidden are
    ''' not tracked, so the next show always rebuilds.
    ''' </summary>
    Private Sub UpdateStatsExtVisibility()
        If Not statsExtReady Then Exit Sub
        If Me.Visible Then
            If statsExtDirty Then
                timStatsExt.Start()
            End If
        Else
            timStatsExt.Stop()
            statsExtDirty = True
        End If
    End Sub

    Private Sub timStatsExt_Tick(sender As Object, e As EventArgs) Handles timStatsExt.Tick
        FlushStatsExtUpdates()
    End Sub

    ''' <summary>
    ''' If the main form is busy or input is blocked, this returns before stopping the timer, so the
    ''' tick retries every interval until the way is clear. Otherwise it acts once: it stops the
    ''' timer, then rebuilds if a rebuild is still needed.
    ''' </summary>
    Private Sub FlushStatsExtUpdates()
        If MainForm.isBSY OrElse AppInputBlocker.IsBlocked Then Exit Sub
        timStatsExt.Stop()
        ' BuildStatsExt may have been called directly in the meantime, in which case the dirty
        ' flag is already cleared and nothing is left to do.
        If Not Me.Visible OrElse isAppExit OrElse Not statsExtDirty Then Exit Sub
        BuildStatsExt()
    End Sub

    ''' <summary>
    ''' Computes one row's statistics. Indices are range-checked, sorted and deduplicated. Distance
    ''' and time come from the endpoints when the indices form a contiguous run; otherwise they are
    ''' summed over adjacent pairs. Speed and elevation use every point, and gain/loss use adjacent
    ''' pairs. Only the per-point lists pass the outlier filter; distance, time, gain and loss use
    ''' raw values. With fewer than two valid distinct indices the default result, all NaN with zero
    ''' distance and time, is returned.
    ''' </summary>
    Private Function ComputeStatsCore(lvw As ListView, idxs() As Integer) As StatsResult
        Dim result As New StatsResult()
        ' This return happens before PROGRESS_BEGIN, so it needs no PROGRESS_END. Every later
        ' early return ends the progress it started.
        If lvw Is Nothing OrElse idxs Is Nothing OrElse idxs.Length < 2 Then Return result

        Dim statsTitle As String = UiTextManager.UiTextGetDefault("TGX_1005_0100", "Computing statistics")
        PROGRESS_BEGIN(statsTitle, False, "", False)
        Dim statsHint As String = ""

        Dim itemCount As Integer = lvw.Items.Count
        If itemCount < 2 Then
            PROGRESS_END(statsTitle, False, statsHint, False)
            Return result
        End If

        ' Filter invalid indices and sort
        Dim validIdxList As New List(Of Integer)(idxs.Length)
        ' Drops indices outside the list. With 10 items, {3, 12, -1, 3, 4} becomes {3, 3, 4};
        ' duplicates survive until the next step.
        For i As Integer = 0 To idxs.Length - 1
            Dim idx As Integer = idxs(i)
            If idx >= 0 AndAlso idx < itemCount Then
                validIdxList.Add(idx)
            End If
            ' Reports 0..5 percent. The dedup loop below reports the same range again, so the bar
            ' runs over it twice.
            PROGRESS_UPDATEEX(CInt(0 + 5 * ((i + 1) / idxs.Length)), 100, statsTitle, 5, False, statsHint, False, 100)
        Next
        If validIdxList.Count < 2 Then
            PROGRESS_END(statsTitle, False, statsHint, False)
            Return result
        End If
        Dim i0() As Integer = validIdxList.ToArray()
        ' Ascending order lets the dedup compare neighbors and makes items0(0) and items0(count-1)
        ' the track endpoints.
        Array.Sort(i0)

        'Deduplicate
        Dim sortedIdxs As New List(Of Integer)(i0.Length)
        ' Integer.MinValue cannot equal a valid index, so the first element is always kept. {3, 3,
        ' 4} becomes {3, 4}.
        Dim lastI As Integer = Integer.MinValue
        For I As Integer = 0 To i0.Length - 1
            Dim curI As Integer = i0(I)
            If curI <> lastI Then
                sortedIdxs.Add(curI)
                lastI = curI
            End If
            PROGRESS_UPDATEEX(CInt(0 + 5 * ((I + 1) / i0.Length)), 100, statsTitle, 5, False, statsHint, False, 100)
        Next
        If sortedIdxs.Count < 2 Then
            PROGRESS_END(statsTitle, False, statsHint, False)
            Return result
        End If
        i0 = sortedIdxs.ToArray()

        ' Total Distance and Time (endpoint-based)
        Dim count As Integer = i0.Length
        ' items0 runs parallel to i0. A Tag that is not a T_GPX_LISTITEM becomes Nothing: later
        ' loops skip it, and as an endpoint it counts as distance 0 and time DateTime.MinValue.
        Dim items0(count - 1) As frmMain.T_GPX_LISTITEM
        For I As Integer = 0 To count - 1
            Dim listIdx As Integer = i0(I)
            items0(I) = TryCast(lvw.Items(listIdx).Tag, frmMain.T_GPX_LISTITEM)
            PROGRESS_UPDATEEX(CInt(5 + 20 * ((I + 1) / count)), 100, statsTitle, 5, False, statsHint, False, 100)
        Next
        Dim firstItem As frmMain.T_GPX_LISTITEM = items0(0)
        Dim lastItem As frmMain.T_GPX_LISTITEM = items0(count - 1)
        ' DateTime.MinValue, which is also what Nothing means for a DateTime, marks a missing
        ' time. The "<> Nothing" tests below compare against it.
        Dim startUTC As DateTime = If(firstItem IsNot Nothing, firstItem.TimeUtc, DateTime.MinValue)
        Dim endUTC As DateTime = If(lastItem IsNot Nothing, lastItem.TimeUtc, DateTime.MinValue)
        Dim timeSpanRange As TimeSpan = TimeSpan.Zero

        Dim totalDistanceM As Double = 0.0
        Dim isConsecutive As Boolean = True
        ' After sorting and deduplication, a run without gaps satisfies i0(I) = i0(0) + I. {4, 5,
        ' 6} passes; {4, 5, 7} fails at I = 2.
        For I As Integer = 1 To count - 1
            If i0(I) <> i0(0) + I Then
                isConsecutive = False
                Exit For
            End If
        Next
        ' In the contiguous case Distance is read as a running total along the track, so the span
        ' is last minus first, clamped at 0. Time is counted only when both endpoints carry a
        ' time.
        If isConsecutive Then
            Dim distStart As Double = If(firstItem IsNot Nothing, firstItem.Distance, 0.0)
            Dim distEnd As Double = If(lastItem IsNot Nothing, lastItem.Distance, 0.0)
            totalDistanceM = Math.Max(0, distEnd - distStart)

            If startUTC <> Nothing AndAlso endUTC <> Nothing Then
                timeSpanRange = endUTC - startUTC
            End If
            PROGRESS_UPDATEEX(45, 100, statsTitle, 5, False, "", False, 100)
        Else
            ' With gaps, only pairs of neighboring list rows count, so the jump between selection
            ' blocks adds neither distance nor time. For {2, 3, 4, 8, 9} the pairs (2,3), (3,4)
            ' and (8,9) are summed and (4,8) is skipped. A pair whose distance decreases adds
            ' nothing, while its time difference is still added.
            For j As Integer = 0 To count - 2
                If i0(j + 1) = i0(j) + 1 Then
                    Dim pA As frmMain.T_GPX_LISTITEM = items0(j)
                    Dim pB As frmMain.T_GPX_LISTITEM = items0(j + 1)
                    If pA IsNot Nothing AndAlso pB IsNot Nothing Then
                        ' Distance
                        If pB.Distance > pA.Distance Then
                            totalDistanceM += (pB.Distance - pA.Distance)
                        End If

                        ' Time
                        If pA.TimeUtc <> Nothing AndAlso pB.TimeUtc <> Nothing Then
                            timeSpanRange += (pB.TimeUtc - pA.TimeUtc)
                        End If
                    End If
                End If
                PROGRESS_UPDATEEX(CInt(25 + 20 * ((j + 1) / (count - 1))), 100, statsTitle, 5, False, statsHint, False, 100)
            Next
        End If

        ' Speed, Elevation, and Gain/Loss statistics (item-based)
        Dim prm = MainForm.prmStats
        ' Decimals("F2") returns 2. The rounding only affects the exclude-zero test, so a
        ' magnitude below 0.005 counts as zero: 0.004 rounds to 0.00 and is dropped, while 0.006
        ' rounds to 0.01 and is kept.
        Dim digitsSpeed As Integer = Decimals("F2")  ' 0.01 km/h
        Dim digitsElev As Integer = Decimals("F2")  ' 0.01 m
        Dim digitsGainSpeed As Integer = Decimals("F2")  ' 0.01 km/h

        ' One entry per non-Nothing point, in index order. These raw lists feed the average, min
        ' and max after filtering.
        Dim rawElevList As New List(Of Double)(count)
        Dim rawSpeedList As New List(Of Double)(count)

        For i As Integer = 0 To count - 1
            Dim pt As frmMain.T_GPX_LISTITEM = items0(i)
            If pt IsNot Nothing Then
                rawElevList.Add(pt.Elevation)
                rawSpeedList.Add(pt.Speed)
            End If
            PROGRESS_UPDATEEX(CInt(45 + 25 * ((i + 1) / count)), 100, statsTitle, 5, False, statsHint, False, 100)
        Next

        ' Compute Raw segment speeds for Gain/Loss
        Dim elevGain As Double
        Dim elevLoss As Double
        elevGain = 0.0
        elevLoss = 0.0
        Dim rawGainList As New List(Of Double)(count)
        Dim rawLossList As New List(Of Double)(count)
        For i As Integer = 0 To count - 2
            If i0(i + 1) = i0(i) + 1 Then
                Dim pA As frmMain.T_GPX_LISTITEM = items0(i)
                Dim pB As frmMain.T_GPX_LISTITEM = items0(i + 1)
                If pA IsNot Nothing AndAlso pB IsNot Nothing Then
                    Dim deltaElev As Double = pB.Elevation - pA.Elevation
                    If deltaElev > 0 Then
                        elevGain += deltaElev
                        rawGainList.Add(pB.Speed)
                    ElseIf deltaElev < 0 Then
                        elevLoss += -deltaElev
                        rawLossList.Add(pB.Speed)
                    End If
                End If
            End If
            PROGRESS_UPDATEEX(CInt(70 + 25 * ((i + 1) / (count - 1))), 100, statsTitle, 5, False, statsHint, False, 100)
        Next

        ' Each list is filtered on its own, so each set of bounds comes from its own values. With
        ' ExcludeZero on, an elevation of exactly zero is dropped just like a zero speed.
        Dim elevList As List(Of Double) = ApplyOutlierFilter(rawElevList, prm.OutlierMode, prm.ExcludeZero, digitsElev)
        Dim speedList As List(Of Double) = ApplyOutlierFilter(rawSpeedList, prm.OutlierMode, prm.ExcludeZero, digitsSpeed)
        Dim gainSpeedList As List(Of Double) = ApplyOutlierFilter(rawGainList, prm.OutlierMode, prm.ExcludeZero, digitsGainSpeed)
        Dim lossSpeedList As List(Of Double) = ApplyOutlierFilter(rawLossList, prm.OutlierMode, prm.ExcludeZero, digitsGainSpeed)

        ' The bar reaches 100 before the result is assembled; PROGRESS_END follows at the end.
        PROGRESS_UPDATEEX(100, 100, statsTitle, 5, False, statsHint, False, 100)

        ' Build result
        result.TotalDistanceM = totalDistanceM
        result.TotalTime = timeSpanRange

        ' Each block below runs only when its filtered list has values. Otherwise the NaN defaults
        ' stay, for example when every speed is zero and ExcludeZero is on.
        If speedList.Count > 0 Then
            Dim sSum As Double = 0.0, sMin As Double = Double.PositiveInfinity, sMax As Double = Double.NegativeInfinity
            For Each v As Double In speedList
                sSum += v
                If v < sMin Then sMin = v
                If v > sMax Then sMax = v
            Next
            result.AvgSpeedKmh = sSum / speedList.Count
            result.MinSpeedKmh = sMin
            result.MaxSpeedKmh = sMax
        End If

        If elevList.Count > 0 Then
            Dim eMin As Double = Double.PositiveInfinity, eMax As Double = Double.NegativeInfinity, eSum As Double = 0.0
            For Each v As Double In elevList
                eSum += v
                If v < eMin Then eMin = v
                If v > eMax Then eMax = v
            Next
            result.AvgElev = eSum / elevList.Count
            result.MinElev = eMin
            result.MaxElev = eMax
        End If
        ' Assigned unconditionally, so gain and loss are 0 rather than NaN once two valid points
        ' are present, even if no step climbed or descended.
        result.ElevGain = elevGain
        result.ElevLoss = elevLoss

        If gainSpeedList.Count > 0 Then
            Dim gsMin As Double = Double.PositiveInfinity, gsMax As Double = Double.NegativeInfinity, gsSum As Double = 0.0
            For Each v As Double In gainSpeedList
                gsSum += v
                If v < gsMin Then gsMin = v
                If v > gsMax Then gsMax = v
            Next
            result.GainAvgSpeedKmh = gsSum / gainSpeedList.Count
            result.GainMinSpeedKmh = gsMin
            result.GainMaxSpeedKmh = gsMax
        End If

        If lossSpeedList.Count > 0 Then
            Dim lsMin As Double = Double.PositiveInfinity, lsMax As Double = Double.NegativeInfinity, lsSum As Double = 0.0
            For Each v As Double In lossSpeedList
                lsSum += v
                If v < lsMin Then lsMin = v
                If v > lsMax Then lsMax = v
            Next
            result.LossAvgSpeedKmh = lsSum / lossSpeedList.Count
            result.LossMinSpeedKmh = lsMin
            result.LossMaxSpeedKmh = lsMax
        End If
        PROGRESS_END(statsTitle, False, statsHint, False)
        Return result
    End Function


    ''' <summary>
    ''' First drops NaN and infinity, and also values that round to zero when excludeZero is set. It
    ''' then keeps the values inside the bounds of the chosen mode, in their original order. If the
    ''' spread is degenerate (IQR ≤ 0, MAD = 0 or SD = 0) the cleaned list is returned unfiltered.
    ''' When prm is omitted, all its fields are zero and the defaults below apply.
    ''' </summary>
    Private Function ApplyOutlierFilter(values As IEnumerable(Of Double), mode As Integer, excludeZero As Boolean,
                Optional roundDigits As Integer = -1,
                Optional prm As OutlierParams = Nothing) As List(Of Double)
        If values Is Nothing Then Return New List(Of Double)()

        Dim list As List(Of Double) =
            If(excludeZero,
               values.Where(Function(v)
                                If Double.IsNaN(v) OrElse Double.IsInfinity(v) Then Return False
                                ' Rounding is used only to decide "is zero"; the values that are
                                ' kept stay unrounded.
                                Dim r = If(roundDigits >= 0, Math.Round(v, roundDigits), v)
                                Return r <> 0.0
                            End Function).ToList(),
               values.Where(Function(v) Not Double.IsNaN(v) AndAlso Not Double.IsInfinity(v)).ToList())

        ' An empty list returns before any statistic is taken, which keeps Average and the median
        ' code away from empty input.
        If list.Count = 0 Then Return list

        ' prm is a structure passed by value, so these defaults change only the local copy and not
        ' the caller's.
        If prm.IqrK <= 0 Then prm.IqrK = 1.5
        If prm.MadThresh <= 0 Then prm.MadThresh = 3.5
        If prm.ZThresh <= 0 Then prm.ZThresh = 3.0

        Select Case mode
            Case OUTLIER_NONE
                Return list

            Case OUTLIER_IQR
                ' Example: sorted {1, 2, 3, 4, 100} gives q1 = 2 and q3 = 4, so IQR = 2. With k =
                ' 1.5 the bounds are -1 and 7, and 100 is removed.
                Dim sorted = list.OrderBy(Function(x) x).ToList()
                Dim q1 = PercentileSorted(sorted, 0.25)
                Dim q3 = PercentileSorted(sorted, 0.75)
                Dim iqr = q3 - q1
                If iqr <= 0 Then Return list
                Dim lower = q1 - prm.IqrK * iqr
                Dim upper = q3 + prm.IqrK * iqr
                Return list.Where(Function(x) x >= lower AndAlso x <= upper).ToList()

            Case OUTLIER_MAD
                ' Example: {1, 2, 3, 4, 100} has median 3. The deviations {2, 1, 0, 1, 97} have
                ' median 1. For 100 the score is 0.6745*97/1 ≈ 65.4, above 3.5, so it is removed;
                ' for 1 the score is 1.35, so it stays.
                Dim med0 = Median(list)
                Dim dev = list.Select(Function(x) Math.Abs(x - med0)).ToList()
                Dim mad = Median(dev)
                If mad = 0 Then Return list
                ' Multiplying by 0.6745 turns the deviation-to-MAD ratio into the usual modified
                ' z-score, so the threshold reads on a standard-deviation scale.
                Const k = 0.6745     ' MAD scaling factor
                Return list.Where(Function(x) Math.Abs(k * (x - med0) / mad) <= prm.MadThresh).ToList()

            Case OUTLIER_ZSCORE
                ' Uses the sample standard deviation. In {10, 10, 10, 10, 50} the mean is 18 and
                ' sd ≈ 17.9, so 50 scores only about 1.79 and stays at the default threshold of 3.
                ' With n values no score can exceed (n-1)/√n.
                Dim avg = list.Average()
                Dim sd = StdDevSample(list)
                If sd = 0 Then Return list
                Return list.Where(Function(x) Math.Abs((x - avg) / sd) <= prm.ZThresh).ToList()

            Case Else
                Return list
        End Select
    End Function

    ''' <summary>
    ''' Thresholds for ApplyOutlierFilter. Any field that is zero or negative is replaced by its
    ''' default: IQR factor 1.5, MAD threshold 3.5, z threshold 3.0.
    ''' </summary>
    Private Structure OutlierParams
        Dim IqrK As Double
        Dim MadThresh As Double
        Dim ZThresh As Double
    End Structure

    ''' <summary>
    ''' Sorts a copy, so the caller's list keeps its order. An even count averages the two middle
    ''' values: {4, 1, 3, 2} gives (2+3)/2 = 2.5. Empty or Nothing gives NaN.
    ''' </summary>
    Private Function Median(arr As IList(Of Double)) As Double
        If arr Is Nothing OrElse arr.Count = 0 Then Return Double.NaN
        Dim sorted = arr.OrderBy(Function(x) x).ToList()
        Dim n = sorted.Count
        If n Mod 2 = 1 Then
            Return sorted(n \ 2)
        Else
            Return (sorted(n \ 2 - 1) + sorted(n \ 2)) / 2.0
        End If
    End Function

    ''' <summary>
    ''' Expects input already in ascending order, and interpolates linearly between neighboring
    ''' ranks. For {10, 20, 30, 40} and p = 0.25 the rank is 0.75, so the result is 10*0.25 +
    ''' 20*0.75 = 17.5.
    ''' </summary>
    Private Function PercentileSorted(sorted As IList(Of Double), p As Double) As Double
        If sorted Is Nothing OrElse sorted.Count = 0 Then Return Double.NaN
        If sorted.Count = 1 Then Return sorted(0)
        If p <= 0 Then Return sorted(0)
        If p >= 1 Then Return sorted(sorted.Count - 1)
        Dim rank = (sorted.Count - 1) * p
        Dim i0 = CInt(Math.Floor(rank))
        Dim w = rank - i0
        ' i0 + 1 stays in range: p < 1 makes rank < Count - 1, so i0 ≤ Count - 2.
        Return sorted(i0) * (1 - w) + sorted(i0 + 1) * w
    End Function

    ''' <summary>
    ''' Divides by n - 1. With fewer than two values it returns 0, which makes the z-score mode
    ''' return its list unfiltered.
    ''' </summary>
    Private Function StdDevSample(arr As IList(Of Double)) As Double
        If arr Is Nothing OrElse arr.Count < 2 Then Return 0.0
        Dim avg = arr.Average()
        Dim sumSq = 0.0
        For i = 0 To arr.Count - 1
            Dim d = arr(i) - avg
            sumSq += d * d
        Next
        Return Math.Sqrt(sumSq / (arr.Count - 1))
    End Function

    ''' <summary>
    ''' "F2" and "f2" give 2. A format that does not start with F, or whose digit part does not
    ''' parse, gives 0.
    ''' </summary>
    Private Function Decimals(fmt As String) As Integer
        If String.IsNullOrEmpty(fmt) Then Return 0
        If (fmt(0) = "F"c OrElse fmt(0) = "f"c) Then
            Dim digits As Integer
            If fmt.Length > 1 AndAlso Integer.TryParse(fmt.Substring(1), digits) Then
                Return digits
            End If
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Clamps the range to the current lvwGpx items and lists every index in it. With 10 items,
    ''' (-3, 2) gives {0, 1, 2}; (12, 15) gives an empty array.
    ''' </summary>
    Private Function GetStatsExtIndices(firstIdx As Integer, lastIdx As Integer) As Integer()
        Dim maxIdx As Integer = MainForm.lvwGpx.Items.Count - 1
        firstIdx = Math.Max(0, firstIdx)
        lastIdx = Math.Min(maxIdx, lastIdx)
        If lastIdx < firstIdx Then Return Array.Empty(Of Integer)()

        Dim idxs(lastIdx - firstIdx) As Integer
        For I As Integer = 0 To idxs.Length - 1
            idxs(I) = firstIdx + I
        Next
        Return idxs
    End Function

    ''' <summary>
    ''' Combines ComputeStatsCore with sensor statistics over the same indices. The sensor part uses
    ''' each entry of idxs as given (no sorting, deduplication or outlier filter) and indexes lvwGpx
    ''' directly, so the entries must be valid rows; all callers build them from GetStatsExtIndices
    ''' or SelectedIndices.
    ''' </summary>
    Private Function CalculateStatsExtRow(key As String, name As String, range As String, idxs() As Integer) As T_STATS_EXT_ROW
        Dim result As New T_STATS_EXT_ROW() With {.Key = key, .Name = name, .Range = range, .Indices = idxs}
        result.Stats = ComputeStatsCore(MainForm.lvwGpx, idxs)

        Dim sensorTotals(3) As Double
        Dim sensorCounts(3) As Integer
        For sI = 0 To result.Sensors.Length - 1
            result.Sensors(sI) = Double.NaN
        Next
        Dim sensorValues(3) As Double
        For Each idx In idxs
            Dim pt = TryCast(MainForm.lvwGpx.Items(idx).Tag, frmMain.T_GPX_LISTITEM)
            If pt Is Nothing Then Continue For

            ' A heart rate of 0 or below counts as missing. Cadence, power and temperature are
            ' skipped only when NaN or infinite, so a zero reading counts. Heart rates 120, 0, 130
            ' give avg 125, min 120, max 130.
            sensorValues(0) = If(pt.HR > 0, CDbl(pt.HR), Double.NaN)
            sensorValues(1) = pt.Cadence
            sensorValues(2) = pt.Power
            sensorValues(3) = pt.AirTemp
            For sI = 0 To sensorValues.Length - 1
                Dim value = sensorValues(sI)
                If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then Continue For
                ' The slot base for sensor sI: cadence (sI = 1) writes min to slot 4 and max to
                ' slot 5. The first valid value seeds both slots, because they start as NaN.
                Dim baseIdx = sI * 3
                If sensorCounts(sI) = 0 Then
                    result.Sensors(baseIdx + 1) = value
                    result.Sensors(baseIdx + 2) = value
                Else
                    result.Sensors(baseIdx + 1) = Math.Min(result.Sensors(baseIdx + 1), value)
                    result.Sensors(baseIdx + 2) = Math.Max(result.Sensors(baseIdx + 2), value)
                End If
                sensorTotals(sI) += value
                sensorCounts(sI) += 1
            Next
        Next

        ' The average slot stays NaN for a sensor with no valid reading, so its three cells show
        ' "-".
        For sI = 0 To sensorTotals.Length - 1
            If sensorCounts(sI) > 0 Then
                result.Sensors(sI * 3) = sensorTotals(sI) / sensorCounts(sI)
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Fewer than two selected rows yields Nothing, and the merge then removes any existing SELECT
    ''' row. SelectedIndices order is passed as is; ComputeStatsCore sorts it.
    ''' </summary>
    Private Function CalculateStatsExtSelection() As T_STATS_EXT_ROW
        Dim selectedIdx As ListView.SelectedIndexCollection = MainForm.lvwGpx.SelectedIndices
        If selectedIdx.Count < 2 Then Return Nothing

        Dim indices(selectedIdx.Count - 1) As Integer
        selectedIdx.CopyTo(indices, 0)
        Return CalculateStatsExtRow("SELECT", GetStatsExtRowName("SELECT"), "-", indices)
    End Function

    ''' <summary>
    ''' Returns Nothing without a map window or when the map returns Nothing. An empty list still
    ''' yields a row with no indices, whose statistics all show "-".
    ''' </summary>
    Private Function CalculateStatsExtCheckedSegments() As T_STATS_EXT_ROW
        If MainForm Is Nothing OrElse MainForm.mapForm Is Nothing Then Return Nothing
        Dim checkedSegments As List(Of frmMap.TimeSegment) = MainForm.mapForm.GetCheckedMultiOverlayStatsSegments()
        If checkedSegments Is Nothing Then Return Nothing

        ' The set merges overlapping segments so each point counts once. Segments 0..4 and 3..6
        ' give the seven indices 0..6.
        Dim indexSet As New HashSet(Of Integer)()
        Dim texts As New List(Of String)()
        For Each segment As frmMap.TimeSegment In checkedSegments
            If segment Is Nothing Then Continue For
            If Not String.IsNullOrWhiteSpace(segment.Text) Then texts.Add(segment.Text)
            Dim segmentIndices() As Integer = GetStatsExtIndices(segment.StartIdx, segment.EndIdx)
            For Each idx In segmentIndices
                indexSet.Add(idx)
            Next
        Next

        Dim indices() As Integer
        If indexSet.Count = 0 Then
            indices = Array.Empty(Of Integer)()
        Else
            ReDim indices(indexSet.Count - 1)
            indexSet.CopyTo(indices)
            ' HashSet order is not defined, so the indices are sorted to keep the row's Indices
            ' ascending.
            Array.Sort(indices)
        End If
        ' Segment texts are joined with commas; "-" is used when no checked segment has text.
        Dim rangeText As String = If(texts.Count = 0, "-", String.Join(",", texts))
        Return CalculateStatsExtRow("CHECKED_SEGMENTS", GetStatsExtRowName("CHECKED_SEGMENTS"), rangeText, indices)
    End Function

    ''' <summary>
    ''' The map numbers segment groups from 1, while row keys count from 0, so group 3 selects
    ''' "SEGMENT_2". Zero or a negative number, or a group without a row, changes nothing.
    ''' </summary>
    Friend Sub SelectStatsExtSegment(groupNo As Integer)
        If groupNo <= 0 Then Exit Sub
        Dim rowKey As String = "SEGMENT_" & (groupNo - 1).ToString()
        Dim targetItem As ListViewItem = Nothing
        For Each item As ListViewItem In lvwStats.Items
            Dim row = TryCast(item.Tag, T_STATS_EXT_ROW)
            If row IsNot Nothing AndAlso row.Key = rowKey Then
                targetItem = item
                Exit For
            End If
        Next
        If targetItem Is Nothing Then Exit Sub

        ' The flag is held across the whole selection change and reset in Finally, so the
        ' selection events raised here never call back into the map.
        statsExtSegmentLinkBusy = True
        lvwStats.BeginUpdate()
        Try
            lvwStats.SelectedItems.Clear()
            targetItem.Selected = True
            targetItem.Focused = True
            If Me.Visible Then targetItem.EnsureVisible()
        Finally
            lvwStats.EndUpdate()
            statsExtSegmentLinkBusy = False
        End Try
    End Sub

    ''' <summary>
    ''' Refreshes only the CHECKED_SEGMENTS row. When the form is hidden or not yet ready it only
    ''' marks the table dirty, and when the main form is busy it falls back to the timer path.
    ''' </summary>
    Friend Sub UpdateStatsExtCheckedSegments()
        If Me.IsDisposed OrElse isAppExit Then Exit Sub
        If Not statsExtReady OrElse Not Me.Visible Then
            statsExtDirty = True
            Exit Sub
        End If
        If MainForm.isBSY OrElse AppInputBlocker.IsBlocked Then
            RequestStatsExtUpdate()
            Exit Sub
        End If

        ' A Nothing result removes the row, because ApplyStatsExtRow treats Nothing as deletion.
        Dim selectedRow As T_STATS_EXT_ROW = CalculateStatsExtCheckedSegments()
        ApplyStatsExtRow("CHECKED_SEGMENTS", selectedRow)
    End Sub

    ''' <summary>
    ''' Full rebuild, in row order DATA, WALK, SELECT, CHECKED_SEGMENTS, then SEGMENT_0 onwards.
    ''' Input is blocked under STATS_EXT_SECTION during the work, and Finally always ends progress
    ''' and unblocks. If a calculation throws, statsExtDirty stays True, so the next request
    ''' rebuilds again.
    ''' </summary>
    Friend Sub BuildStatsExt()
        If Not statsExtReady OrElse isAppExit Then Exit Sub

        timStatsExt.Stop()
        Dim statsTitle As String = UiTextManager.UiTextGetDefault("TGX_1005_0100", "Computing statistics")
        Dim statsHint As String = "MAIN"
        Dim progressActive As Boolean = False
        Dim firstIdx As Integer = 0
        Dim lastIdx As Integer = 0
        AppInputBlocker.Block(STATS_EXT_SECTION, 0)
        Try
            PROGRESS_BEGIN(statsTitle, False, statsHint, False)
            progressActive = True
            Dim rows As New List(Of T_STATS_EXT_ROW)
            ' DATA covers every list item. An empty list yields an empty index array and a row of
            ' "-" values.
            rows.Add(CalculateStatsExtRow("DATA", GetStatsExtRowName("DATA"), "-", GetStatsExtIndices(0, MainForm.lvwGpx.Items.Count - 1)))
            PROGRESS_UPDATE(5, statsTitle, True, statsHint, False)
            ' The walk range is reset before the query, so a failed GetStatsWalkRange leaves no
            ' stale range for UpdateStatsExtWalk to compare against.
            statsExtWalkFirst = -1
            statsExtWalkLast = -1
            If MainForm.walkForm IsNot Nothing AndAlso MainForm.walkForm.GetStatsWalkRange(firstIdx, lastIdx) Then
                ' The range text is shown 1-based: indices 0 and 9 appear as "1-10".
                rows.Add(CalculateStatsExtRow("WALK", GetStatsExtRowName("WALK"), (firstIdx + 1).ToString() & "-" & (lastIdx + 1).ToString(), GetStatsExtIndices(firstIdx, lastIdx)))
                statsExtWalkFirst = firstIdx
                statsExtWalkLast = lastIdx
            End If
            Dim selectedRow As T_STATS_EXT_ROW = CalculateStatsExtSelection()
            If selectedRow IsNot Nothing Then rows.Add(selectedRow)

            Dim checkedSegmentRow = CalculateStatsExtCheckedSegments()
            If checkedSegmentRow IsNot Nothing Then rows.Add(checkedSegmentRow)

            PROGRESS_UPDATE(10, statsTitle, True, statsHint, False)

            Dim segmentsToAnalyze As New List(Of frmMap.TimeSegment)()
            ' Color segments are analyzed only while the map actively renders color coding. Their
            ' keys follow the order of renderedSegments.
            If MainForm.mapForm IsNot Nothing AndAlso MainForm.mapForm.renderedColorCodingActive Then
                segmentsToAnalyze.AddRange(MainForm.mapForm.renderedSegments)
            End If

            Dim progressNow As Integer = 10
            For i As Integer = 0 To segmentsToAnalyze.Count - 1
                Dim segment = segmentsToAnalyze(i)
                Dim rowKey As String = "SEGMENT_" & i.ToString()
                rows.Add(CalculateStatsExtRow(rowKey, GetStatsExtRowName(rowKey), segment.Text, GetStatsExtIndices(segment.StartIdx, segment.EndIdx)))

                ' The step is computed in Long and spans 10..90. A new value is reported only when
                ' it has advanced by 2 or on the last segment. With 100 segments, i = 0 gives 10
                ' (not reported) and i = 2 gives 12 (reported).
                Dim progressStep As Integer = 10 + CInt((i + 1) * 80L \ Math.Max(1, segmentsToAnalyze.Count))
                If progressStep >= progressNow + 2 OrElse i = segmentsToAnalyze.Count - 1 Then
                    progressNow = progressStep
                    PROGRESS_UPDATE(progressStep, statsTitle, True, statsHint, False)
                End If
            Next
            If segmentsToAnalyze.Count = 0 Then PROGRESS_UPDATE(90, statsTitle, True, statsHint, False)

            PROGRESS_UPDATE(95, statsTitle, True, statsHint, False)
            ' Sensor columns are updated before the rows are applied, so the visible columns match
            ' the data just loaded.
            ApplyStatsExtSensorColumns()
            ApplyStatsExtRows(rows)
            statsExtDirty = False
        Finally
            If progressActive Then PROGRESS_END(statsTitle, False, statsHint, False)
            AppInputBlocker.Unblock(STATS_EXT_SECTION)
        End Try
    End Sub

    ''' <summary>
    ''' Recomputes only the WALK row, and only while both this form and the walk window are visible.
    ''' An unchanged range is skipped unless the table is dirty. An empty list or a reversed range
    ''' removes the row, and the range is recorded either way.
    ''' </summary>
    Friend Sub UpdateStatsExtWalk(firstIdx As Integer, lastIdx As Integer)
        If Not Me.Visible OrElse isAppExit Then Exit Sub
        If MainForm.walkForm Is Nothing OrElse Not MainForm.walkForm.Visible Then Exit Sub

        If firstIdx = statsExtWalkFirst AndAlso lastIdx = statsExtWalkLast AndAlso Not statsExtDirty Then Exit Sub

        Dim walkRow As T_STATS_EXT_ROW = Nothing
        If lastIdx >= firstIdx AndAlso MainForm.lvwGpx.Items.Count > 0 Then
            walkRow = CalculateStatsExtRow("WALK", GetStatsExtRowName("WALK"), (firstIdx + 1).ToString() & "-" & (lastIdx + 1).ToString(), GetStatsExtIndices(firstIdx, lastIdx))
        End If

        ApplyStatsExtRow("WALK", walkRow)
        statsExtWalkFirst = firstIdx
        statsExtWalkLast = lastIdx
    End Sub

    ''' <summary>
    ''' Merges freshly computed rows into lvwStats by key, reusing existing items so their selection
    ''' survives. Row keys must be unique: Dictionary.Add throws on a duplicate. The list is touched
    ''' only when the count, the order or any cell text differs.
    ''' </summary>
    Private Sub ApplyStatsExtRows(rows As List(Of T_STATS_EXT_ROW))
        Dim itemsByKey As New Dictionary(Of String, ListViewItem)
        For Each item As ListViewItem In lvwStats.Items
            Dim row As T_STATS_EXT_ROW = CType(item.Tag, T_STATS_EXT_ROW)
            itemsByKey.Add(row.Key, item)
        Next

        Dim values As New List(Of String())(rows.Count)
        Dim needsLayout As Boolean = rows.Count <> lvwStats.Items.Count
        For i As Integer = 0 To rows.Count - 1
            Dim row As T_STATS_EXT_ROW = rows(i)
            Dim rowValues() As String = GetStatsExtValues(row)
            values.Add(rowValues)

            Dim item As ListViewItem = Nothing
            If itemsByKey.TryGetValue(row.Key, item) Then
                ' The Tag is refreshed even when no layout change follows, so later lookups always
                ' see the newest statistics.
                item.Tag = row
                If item.Index <> i Then needsLayout = True
                For t As Integer = 0 To rowValues.Length - 1
                    If item.SubItems(t).Text <> rowValues(t) Then needsLayout = True
                Next
            Else
                needsLayout = True
            End If
        Next

        If needsLayout Then
            Dim present As New HashSet(Of String)
            For Each row As T_STATS_EXT_ROW In rows
                present.Add(row.Key)
            Next

            lvwStats.BeginUpdate()
            Try
                ' Removing from the end keeps the indices of the items still to be checked valid.
                For i As Integer = lvwStats.Items.Count - 1 To 0 Step -1
                    Dim row As T_STATS_EXT_ROW = CType(lvwStats.Items(i).Tag, T_STATS_EXT_ROW)
                    If Not present.Contains(row.Key) Then lvwStats.Items.RemoveAt(i)
                Next

                ' Fills position i with row i, either by moving the existing item or by inserting
                ' a new one. Going from DATA, SEGMENT_0 to DATA, WALK, SEGMENT_0 inserts WALK at
                ' 1, and SEGMENT_0 then already sits at 2.
                For i As Integer = 0 To rows.Count - 1
                    Dim item As ListViewItem = Nothing
                    If itemsByKey.TryGetValue(rows(i).Key, item) Then
                        If item.Index <> i Then
                            ' Remove and Insert drop the item's selection, so it is saved first
                            ' and restored afterwards.
                            Dim selectedState = item.Selected
                            lvwStats.Items.Remove(item)
                            lvwStats.Items.Insert(i, item)
                            item.Selected = selectedState
                        End If
                        For t As Integer = 0 To values(i).Length - 1
                            If item.SubItems(t).Text <> values(i)(t) Then item.SubItems(t).Text = values(i)(t)
                        Next
                    Else
                        lvwStats.Items.Insert(i, CreateStatsExtItem(rows(i)))
                    End If
                Next
            Finally
                lvwStats.EndUpdate()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Invariant culture always gives "." as the decimal separator, whatever the user's locale, so
    ''' copied text keeps the same form. NaN and infinity become "-".
    ''' </summary>
    Private Function FormatStatsExtValue(value As Double, fmt As String) As String
        If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then Return "-"
        Return value.ToString(fmt, System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Updates one row in place with redraw suspended. The row is repainted only when a changed
    ''' cell lies in a column wider than 0; changes in hidden columns need no repaint.
    ''' </summary>
    Private Sub UpdateStatsExtRowValues(item As ListViewItem, row As T_STATS_EXT_ROW, values() As String)
        item.Tag = row
        Dim visibleChanged As Boolean = False
        lvwStats.SetStatsRedraw(False)
        Try
            For I As Integer = 0 To values.Length - 1
                If item.SubItems(I).Text <> values(I) Then
                    item.SubItems(I).Text = values(I)
                    If lvwStats.Columns(I).Width > 0 Then visibleChanged = True
                End If
            Next
        Finally
            lvwStats.SetStatsRedraw(True)
        End Try

        If visibleChanged Then
            lvwStats.RedrawItems(item.Index, item.Index, False)
            lvwStats.Update()
        End If
    End Sub


    ''' <summary>
    ''' Three cases: an existing item with a row is updated in place; a Nothing row removes the
    ''' existing item; a new row is inserted at its place in the fixed row order.
    ''' </summary>
    Private Sub ApplyStatsExtRow(key As String, row As T_STATS_EXT_ROW)
        Dim item As ListViewItem = Nothing
        For Each rowItem As ListViewItem In lvwStats.Items
            Dim currRow As T_STATS_EXT_ROW = TryCast(rowItem.Tag, T_STATS_EXT_ROW)
            If currRow IsNot Nothing AndAlso currRow.Key = key Then
                item = rowItem
                Exit For
            End If
        Next

        Dim values() As String = If(row Is Nothing, Nothing, GetStatsExtValues(row))
        If item IsNot Nothing AndAlso row IsNot Nothing Then
            UpdateStatsExtRowValues(item, row, values)
            Exit Sub
        End If

        lvwStats.BeginUpdate()
        Try
            If row Is Nothing Then
                If item IsNot Nothing Then lvwStats.Items.Remove(item)
            ElseIf item Is Nothing Then
                ' The default place is right after DATA, or 0 in an empty list. SELECT goes after
                ' WALK. CHECKED_SEGMENTS goes after the last WALK or SELECT found, so with DATA,
                ' WALK, SELECT, SEGMENT_0 it lands at index 3.
                Dim insertIndex As Integer = Math.Min(1, lvwStats.Items.Count)
                If key = "SELECT" Then
                    For Each rowItem As ListViewItem In lvwStats.Items
                        Dim currRow As T_STATS_EXT_ROW = TryCast(rowItem.Tag, T_STATS_EXT_ROW)
                        If currRow IsNot Nothing AndAlso currRow.Key = "WALK" Then insertIndex = rowItem.Index + 1
                    Next
                ElseIf key = "CHECKED_SEGMENTS" Then
                    For Each rowItem As ListViewItem In lvwStats.Items
                        Dim currRow As T_STATS_EXT_ROW = TryCast(rowItem.Tag, T_STATS_EXT_ROW)
                        If currRow IsNot Nothing AndAlso (currRow.Key = "WALK" OrElse currRow.Key = "SELECT") Then
                            insertIndex = rowItem.Index + 1
                        End If
                    Next
                End If
                lvwStats.Items.Insert(insertIndex, CreateStatsExtItem(row))
            End If
        Finally
            lvwStats.EndUpdate()
            lvwStats.Update()
        End Try
    End Sub

    ''' <summary>
    ''' Only segment rows can carry a mark. The result is "*" as soon as any covered list row whose
    ''' name is not blank has a "GROUP" check mark; otherwise it is empty.
    ''' </summary>
    Private Function GetStatsExtChkText(row As T_STATS_EXT_ROW) As String
        If row Is Nothing OrElse row.Indices Is Nothing Then Return ""
        If Not row.Key.StartsWith("SEGMENT_", StringComparison.Ordinal) Then Return ""
        If MainForm Is Nothing OrElse MainForm.lvwGpx Is Nothing Then Return ""

        For Each idx In row.Indices
            If idx < 0 OrElse idx >= MainForm.lvwGpx.Items.Count Then Continue For
            Dim trkItem = MainForm.lvwGpx.Items(idx)
            If trkItem IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(trkItem.Name) AndAlso ChkMarkManagerModule.HasChkMark(trkItem.Name, "GROUP") Then
                Return "*"
            End If
        Next

        Return ""
    End Function

    ''' <summary>
    ''' Rewrites only the mark cell of each row without recomputing any statistics, so it is cheap
    ''' to call after check marks change.
    ''' </summary>
    Friend Sub RefreshStatsExtChkMarks()
        If Me.IsDisposed OrElse isAppExit Then Exit Sub

        lvwStats.BeginUpdate()
        Try
            For Each statsItem As ListViewItem In lvwStats.Items
                Dim row As T_STATS_EXT_ROW = TryCast(statsItem.Tag, T_STATS_EXT_ROW)
                If row Is Nothing OrElse statsItem.SubItems.Count = 0 Then Continue For

                Dim chkText As String = GetStatsExtChkText(row)
                If statsItem.SubItems(0).Text <> chkText Then
                    statsItem.SubItems(0).Text = chkText
                End If
            Next
        Finally
            lvwStats.EndUpdate()
        End Try
    End Sub

    ''' <summary>
    ''' UseItemStyleForSubItems must be False; otherwise the ListView ignores the per-cell BackColor
    ''' that SetStatsExtColumnGroupColor sets.
    ''' </summary>
    Private Function CreateStatsExtItem(row As T_STATS_EXT_ROW) As ListViewItem
        Dim item As New ListViewItem(GetStatsExtValues(row))
        item.Tag = row
        item.UseItemStyleForSubItems = False
        SetStatsExtColumnGroupColor(item)
        Return item
    End Function

    ''' <summary>
    ''' Produces the 31 cell strings in column order: mark, name, range, distance, time, then 14
    ''' speed, elevation, gain and loss values, then 12 sensor values. Zero distance and zero time
    ''' show "-", and so does any negative speed.
    ''' </summary>
    Private Function GetStatsExtValues(row As T_STATS_EXT_ROW) As String()
        Dim r = row.Stats
        Dim values As New List(Of String) From {
            GetStatsExtChkText(row),
            row.Name,
            row.Range,
            FormatStatsExtValue(If(r.TotalDistanceM <= 0, Double.NaN, r.TotalDistanceM), "F2"),
            If(r.TotalTime = TimeSpan.Zero, "-", FormatStatsExtElapsedTime(r.TotalTime)),
            FormatStatsExtValue(If(r.AvgSpeedKmh < 0, Double.NaN, r.AvgSpeedKmh), "F2"),
            FormatStatsExtValue(If(r.MinSpeedKmh < 0, Double.NaN, r.MinSpeedKmh), "F2"),
            FormatStatsExtValue(If(r.MaxSpeedKmh < 0, Double.NaN, r.MaxSpeedKmh), "F2"),
            FormatStatsExtValue(r.AvgElev, "F2"),
            FormatStatsExtValue(r.MinElev, "F2"),
            FormatStatsExtValue(r.MaxElev, "F2"),
            FormatStatsExtValue(r.ElevGain, "F2"),
            FormatStatsExtValue(If(r.GainAvgSpeedKmh < 0, Double.NaN, r.GainAvgSpeedKmh), "F2"),
            FormatStatsExtValue(If(r.GainMinSpeedKmh < 0, Double.NaN, r.GainMinSpeedKmh), "F2"),
            FormatStatsExtValue(If(r.GainMaxSpeedKmh < 0, Double.NaN, r.GainMaxSpeedKmh), "F2"),
            FormatStatsExtValue(r.ElevLoss, "F2"),
            FormatStatsExtValue(If(r.LossAvgSpeedKmh < 0, Double.NaN, r.LossAvgSpeedKmh), "F2"),
            FormatStatsExtValue(If(r.LossMinSpeedKmh < 0, Double.NaN, r.LossMinSpeedKmh), "F2"),
            FormatStatsExtValue(If(r.LossMaxSpeedKmh < 0, Double.NaN, r.LossMaxSpeedKmh), "F2")}

        ' I \ 3 maps a slot to its sensor, so the three heart-rate slots use F0 and the others use
        ' F2.
        Dim sensorFormats() As String = {"F0", "F2", "F2", "F2"}
        For I As Integer = 0 To row.Sensors.Length - 1
            values.Add(FormatStatsExtValue(row.Sensors(I), sensorFormats(I \ 3)))
        Next
        Return values.ToArray()
    End Function

    ''' <summary>
    ''' Enables sensor group menu items according to the loaded data. It shows a group only when the
    ''' sensor is present and the user wants it, and relays out the header once if anything changed.
    ''' The busy flag stops the CheckedChanged handler from saving a check that was forced off as
    ''' the user's preference.
    ''' </summary>
    Private Sub ApplyStatsExtSensorColumns()
        ' The four presence flags are refreshed from the main form for the data now loaded.
        MainForm.GetLoadedSensorPresence(statsExtSensorAvailable(0), statsExtSensorAvailable(1), statsExtSensorAvailable(2), statsExtSensorAvailable(3))

        Dim sensorMenu = CType(statsExtColumnContextMenu.Items(0), ToolStripMenuItem)
        Dim headerChanged As Boolean = False
        statsExtLayoutBusy = True
        Try
            For sensorIndex = 0 To 3
                ' Sensor index 0..3 corresponds to column group and menu position 4..7.
                Dim groupNo = sensorIndex + 4
                Dim sensorItem = CType(sensorMenu.DropDownItems(groupNo), ToolStripMenuItem)
                Dim isAvailable = statsExtSensorAvailable(sensorIndex)
                Dim shouldShow = isAvailable AndAlso statsExtGroupVisible(groupNo)
                If sensorItem.Enabled <> isAvailable Then sensorItem.Enabled = isAvailable
                If sensorItem.Checked <> shouldShow Then sensorItem.Checked = shouldShow
                ' The hidden state of the group's first column equals shouldShow only when the two
                ' disagree: hidden but should show, or shown but should hide.
                If statsExtColumnHidden(statsExtColumnRanges(groupNo)(0)) = shouldShow Then
                    SetStatsExtColumnGroupVisible(groupNo, shouldShow)
                    headerChanged = True
                End If
            Next
        Finally
            statsExtLayoutBusy = False
        End Try

        If headerChanged Then LayoutStatsExtGroupHeader()
    End Sub

    ''' <summary>
    ''' Inclusive first and last column of each group: 0 speed, 1 elevation, 2 gain, 3 loss, 4..7
    ''' sensors. SetStatsExtColumnGroupColor and GetStatsExtColumnHeaderBackColor repeat these
    ''' ranges, so all three must change together.
    ''' </summary>
    Private statsExtColumnRanges()() As Integer = {
        New Integer() {5, 7},
        New Integer() {8, 10},
        New Integer() {11, 14},
        New Integer() {15, 18},
        New Integer() {19, 21},
        New Integer() {22, 24},
        New Integer() {25, 27},
        New Integer() {28, 30}}

    ''' <summary>
    ''' Reads "Width.&lt;column&gt;" and "Visible.&lt;group&gt;" entries from the INI file. A
    ''' missing or non-positive width keeps the current one. Hidden columns only get their stored
    ''' width updated. Check changes made here are ignored by the handler because the busy flag is
    ''' set, and the header is laid out once at the end.
    ''' </summary>
    Friend Sub LoadStatsExtColumns(fileName As String)
        Dim iniFile As New iniFile(fileName)
        Dim columnMenu = CType(statsExtColumnContextMenu.Items(0), ToolStripMenuItem)
        lvwStats.BeginUpdate()
        statsExtLayoutBusy = True
        Try
            For I As Integer = 0 To lvwStats.Columns.Count - 1
                Dim statsExtCol As ColumnHeader = lvwStats.Columns(I)
                Dim w As Integer = iniFile.ReadValueInt(STATS_EXT_SECTION, "Width." & statsExtCol.Name, statsExtColumnWidths(I))
                If w > 0 Then statsExtColumnWidths(I) = w
                If Not statsExtColumnHidden(I) Then statsExtCol.Width = statsExtColumnWidths(I)
            Next

            For groupNo = 0 To statsExtColumnRanges.Length - 1
                Dim groupItem = CType(columnMenu.DropDownItems(groupNo), ToolStripMenuItem)
                ' The group key is the first column's name before the dot, such as "Elevation"
                ' from "Elevation.Avg".
                Dim groupKey = lvwStats.Columns(statsExtColumnRanges(groupNo)(0)).Name.Split("."c)(0)
                statsExtGroupVisible(groupNo) = iniFile.ReadValueBool(STATS_EXT_SECTION, "Visible." & groupKey, True)
                ' A disabled sensor item stays unchecked, while statsExtGroupVisible keeps the
                ' saved preference for when the sensor appears.
                groupItem.Checked = statsExtGroupVisible(groupNo) AndAlso groupItem.Enabled
                SetStatsExtColumnGroupVisible(groupNo, groupItem.Checked)
            Next
        Finally
            statsExtLayoutBusy = False
            lvwStats.EndUpdate()
        End Try
        LayoutStatsExtGroupHeader()
    End Sub

    ''' <summary>
    ''' A hidden column is 0 wide, so its last positive width from statsExtColumnWidths is written
    ''' instead. Group visibility is saved from the preference array, not from the menu checks.
    ''' </summary>
    Friend Sub SaveStatsExtColumns(fileName As String)
        Dim iniFile As New iniFile(fileName)
        For I As Integer = 0 To lvwStats.Columns.Count - 1
            Dim statsExtCol As ColumnHeader = lvwStats.Columns(I)
            If statsExtCol.Width > 0 Then statsExtColumnWidths(I) = statsExtCol.Width
            iniFile.WriteValueInt(STATS_EXT_SECTION, "Width." & statsExtCol.Name, statsExtColumnWidths(I))
        Next
        Dim columnMenu = CType(statsExtColumnContextMenu.Items(0), ToolStripMenuItem)
        For groupNo = 0 To statsExtColumnRanges.Length - 1
            Dim groupItem = CType(columnMenu.DropDownItems(groupNo), ToolStripMenuItem)
            Dim groupKey = lvwStats.Columns(statsExtColumnRanges(groupNo)(0)).Name.Split("."c)(0)
            iniFile.WriteValueBool(STATS_EXT_SECTION, "Visible." & groupKey, statsExtGroupVisible(groupNo))
        Next
    End Sub


    ''' <summary>
    ''' Order matters: SetupStatsExtListViewSample creates the columns, menus and header labels that
    ''' ApplyUiTextCurrent relabels, and InitializeStatsExtUpdates adds those menus to the component
    ''' container.
    ''' </summary>
    Public Sub New(main As frmMain)
        InitializeComponent()
        Me.AutoScaleMode = AutoScaleMode.Dpi
        MainForm = main
        SetupStatsExtListViewSample()
        ApplyUiTextCurrent()
        InitializeStatsExtUpdates()

        InitializeDpi()
    End Sub

    ''' <summary>
    ''' Registers both context menus for DPI handling; they are not child controls of the form.
    ''' </summary>
    Private Sub InitializeDpi()
        InitializeToolStripDpi(Me, DESIGN_DPI_192)
        RegisterContextMenuStripDpi(Me, statsExtColumnContextMenu)
        RegisterContextMenuStripDpi(Me, statsExtRowContextMenu)
    End Sub

#If Not MONO Then
    ''' <summary>
    ''' Suspends header layout during the base DPI handling and column rescaling, then restores the
    ''' earlier busy state instead of clearing it, so a change arriving inside a batch does not end
    ''' that batch. The header is laid out once afterwards, unless an outer batch will do it.
    ''' </summary>
    Protected Overrides Sub OnDpiChanged(e As DpiChangedEventArgs)
        Dim oldLayoutBusy As Boolean = statsExtLayoutBusy
        lvwStats.BeginUpdate()
        statsExtLayoutBusy = True
        Try
            MyBase.OnDpiChanged(e)
            ApplyToolStripDpiChange(Me, e.DeviceDpiOld, e.DeviceDpiNew)
            ApplyStatsExtColumnDpiChange(e.DeviceDpiOld, e.DeviceDpiNew)
            AdjustStatsExtGroupHeaderHeight()
        Finally
            statsExtLayoutBusy = oldLayoutBusy
            lvwStats.EndUpdate()
        End Try
        If Not oldLayoutBusy Then LayoutStatsExtGroupHeader()
    End Sub
#End If

    ''' <summary>
    ''' Rescales the stored widths from oldDpi to newDpi. Hidden columns get their stored width
    ''' rescaled but stay 0 wide. Invalid or unchanged DPI values do nothing.
    ''' </summary>
    Private Sub ApplyStatsExtColumnDpiChange(oldDpi As Integer, newDpi As Integer)
        If oldDpi <= 0 OrElse newDpi <= 0 OrElse oldDpi = newDpi Then Exit Sub
        For I As Integer = 0 To lvwStats.Columns.Count - 1
            Dim width As Integer = statsExtColumnWidths(I)
            If width > 0 Then
                width = ScaleWidthByDpi(width, newDpi, oldDpi)
                statsExtColumnWidths(I) = width
            End If
            If Not statsExtColumnHidden(I) AndAlso width > 0 Then
                lvwStats.Columns(I).Width = width
            End If
        Next
    End Sub

    ''' <summary>
    ''' Applies the current UI language. Every block checks counts or Nothing first, so entries that
    ''' are missing are skipped. The group labels and the menu items use separate text keys.
    ''' </summary>
    Public Sub ApplyUiTextCurrent()
        UiTextApply(Me, UiTextTable.UI_TEXT_TABLE_STATS_EXT, Nothing)
        If lvwStats.Columns.Count >= 31 Then
            lvwStats.Columns(1).Text = UiTextManager.UiTextGetDefault("TGX_0005_0200", "Name")
            lvwStats.Columns(2).Text = UiTextManager.UiTextGetDefault("TGX_0005_0201", "Range")
            lvwStats.Columns(3).Text = UiTextManager.UiTextGetDefault("TGX_0005_0202", "Distance")
            lvwStats.Columns(4).Text = UiTextManager.UiTextGetDefault("TGX_0005_0203", "Time")
            lvwStats.Columns(5).Text = UiTextManager.UiTextGetDefault("TGX_0005_0205", "Avg")
            lvwStats.Columns(6).Text = UiTextManager.UiTextGetDefault("TGX_0005_0206", "Min")
            lvwStats.Columns(7).Text = UiTextManager.UiTextGetDefault("TGX_0005_0207", "Max")
            lvwStats.Columns(8).Text = UiTextManager.UiTextGetDefault("TGX_0005_0209", "Avg")
            lvwStats.Columns(9).Text = UiTextManager.UiTextGetDefault("TGX_0005_0210", "Min")
            lvwStats.Columns(10).Text = UiTextManager.UiTextGetDefault("TGX_0005_0211", "Max")
            lvwStats.Columns(11).Text = UiTextManager.UiTextGetDefault("TGX_0005_0213", "Total")
            lvwStats.Columns(12).Text = UiTextManager.UiTextGetDefault("TGX_0005_0214", "Avg")
            lvwStats.Columns(13).Text = UiTextManager.UiTextGetDefault("TGX_0005_0215", "Min")
            lvwStats.Columns(14).Text = UiTextManager.UiTextGetDefault("TGX_0005_0216", "Max")
            lvwStats.Columns(15).Text = UiTextManager.UiTextGetDefault("TGX_0005_0218", "Total")
            lvwStats.Columns(16).Text = UiTextManager.UiTextGetDefault("TGX_0005_0219", "Avg")
            lvwStats.Columns(17).Text = UiTextManager.UiTextGetDefault("TGX_0005_0220", "Min")
            lvwStats.Columns(18).Text = UiTextManager.UiTextGetDefault("TGX_0005_0221", "Max")
            lvwStats.Columns(19).Text = UiTextManager.UiTextGetDefault("TGX_0005_0223", "Avg")
            lvwStats.Columns(20).Text = UiTextManager.UiTextGetDefault("TGX_0005_0224", "Min")
            lvwStats.Columns(21).Text = UiTextManager.UiTextGetDefault("TGX_0005_0225", "Max")
            lvwStats.Columns(22).Text = UiTextManager.UiTextGetDefault("TGX_0005_0227", "Avg")
            lvwStats.Columns(23).Text = UiTextManager.UiTextGetDefault("TGX_0005_0228", "Min")
            lvwStats.Columns(24).Text = UiTextManager.UiTextGetDefault("TGX_0005_0229", "Max")
            lvwStats.Columns(25).Text = UiTextManager.UiTextGetDefault("TGX_0005_0231", "Avg")
            lvwStats.Columns(26).Text = UiTextManager.UiTextGetDefault("TGX_0005_0232", "Min")
            lvwStats.Columns(27).Text = UiTextManager.UiTextGetDefault("TGX_0005_0233", "Max")
            lvwStats.Columns(28).Text = UiTextManager.UiTextGetDefault("TGX_0005_0235", "Avg")
            lvwStats.Columns(29).Text = UiTextManager.UiTextGetDefault("TGX_0005_0236", "Min")
            lvwStats.Columns(30).Text = UiTextManager.UiTextGetDefault("TGX_0005_0237", "Max")
        End If

        If statsExtColumnContextMenu IsNot Nothing AndAlso statsExtColumnContextMenu.Items.Count > 0 Then
            Dim parentMenu As ToolStripMenuItem = TryCast(statsExtColumnContextMenu.Items(0), ToolStripMenuItem)
            If parentMenu IsNot Nothing Then
                parentMenu.Text = UiTextManager.UiTextGetDefault("TGX_0005_0300", "Columns")
                If parentMenu.DropDownItems.Count >= 8 Then
                    parentMenu.DropDownItems(0).Text = UiTextManager.UiTextGetDefault("TGX_0005_0301", "Speed")
                    parentMenu.DropDownItems(1).Text = UiTextManager.UiTextGetDefault("TGX_0005_0302", "Elevation")
                    parentMenu.DropDownItems(2).Text = UiTextManager.UiTextGetDefault("TGX_0005_0303", "Gain")
                    parentMenu.DropDownItems(3).Text = UiTextManager.UiTextGetDefault("TGX_0005_0304", "Loss")
                    parentMenu.DropDownItems(4).Text = UiTextManager.UiTextGetDefault("TGX_0005_0305", "Heart Rate")
                    parentMenu.DropDownItems(5).Text = UiTextManager.UiTextGetDefault("TGX_0005_0306", "Cadence")
                    parentMenu.DropDownItems(6).Text = UiTextManager.UiTextGetDefault("TGX_0005_0307", "Power")
                    parentMenu.DropDownItems(7).Text = UiTextManager.UiTextGetDefault("TGX_0005_0308", "Air Temp")
                End If
            End If
        End If

        If statsExtRowContextMenu IsNot Nothing AndAlso statsExtRowContextMenu.Items.Count >= 3 Then
            statsExtRowContextMenu.Items(0).Text = UiTextManager.UiTextGetDefault("TGX_0005_0309", "Copy to Clipboard")
            statsExtRowContextMenu.Items(1).Text = UiTextManager.UiTextGetDefault("TGX_0005_0310", "Select All")
            statsExtRowContextMenu.Items(2).Text = UiTextManager.UiTextGetDefault("TGX_0005_0311", "Clear Selection")
        End If

        If statsExtGroupHeaderLabels.Length >= 8 Then
            If statsExtGroupHeaderLabels(0) IsNot Nothing Then statsExtGroupHeaderLabels(0).Text = UiTextManager.UiTextGetDefault("TGX_0005_0204", "Speed")
            If statsExtGroupHeaderLabels(1) IsNot Nothing Then statsExtGroupHeaderLabels(1).Text = UiTextManager.UiTextGetDefault("TGX_0005_0208", "Elevation")
            If statsExtGroupHeaderLabels(2) IsNot Nothing Then statsExtGroupHeaderLabels(2).Text = UiTextManager.UiTextGetDefault("TGX_0005_0212", "Gain")
            If statsExtGroupHeaderLabels(3) IsNot Nothing Then statsExtGroupHeaderLabels(3).Text = UiTextManager.UiTextGetDefault("TGX_0005_0217", "Loss")
            If statsExtGroupHeaderLabels(4) IsNot Nothing Then statsExtGroupHeaderLabels(4).Text = UiTextManager.UiTextGetDefault("TGX_0005_0222", "Heart Rate")
            If statsExtGroupHeaderLabels(5) IsNot Nothing Then statsExtGroupHeaderLabels(5).Text = UiTextManager.UiTextGetDefault("TGX_0005_0226", "Cadence")
            If statsExtGroupHeaderLabels(6) IsNot Nothing Then statsExtGroupHeaderLabels(6).Text = UiTextManager.UiTextGetDefault("TGX_0005_0230", "Power")
            If statsExtGroupHeaderLabels(7) IsNot Nothing Then statsExtGroupHeaderLabels(7).Text = UiTextManager.UiTextGetDefault("TGX_0005_0234", "Air Temp")
        End If

        ' Rows already shown get their translated names, because GetStatsExtRowName depends on the
        ' current language.
        For Each statsItem As ListViewItem In lvwStats.Items
            Dim row As T_STATS_EXT_ROW = TryCast(statsItem.Tag, T_STATS_EXT_ROW)
            If row IsNot Nothing AndAlso statsItem.SubItems.Count > 1 Then
                row.Name = GetStatsExtRowName(row.Key)
                statsItem.SubItems(1).Text = row.Name
            End If
        Next
    End Sub

    ''' <summary>
    ''' Maps a row key to its display name. "SEGMENT_n" becomes "Segment n+1", so SEGMENT_0 reads
    ''' "Segment 1". An unknown key is returned unchanged.
    ''' </summary>
    Private Function GetStatsExtRowName(key As String) As String
        Select Case key
            Case "SELECT"
                Return UiTextManager.UiTextGetDefault("TGX_0005_0400", "Select")
            Case "CHECKED_SEGMENTS"
                Return UiTextManager.UiTextGetDefault("TGX_0005_0401", "Checked Segments")
            Case "DATA"
                Return UiTextManager.UiTextGetDefault("TGX_0005_0402", "Data")
            Case "WALK"
                Return UiTextManager.UiTextGetDefault("TGX_0005_0403", "Walk")
            Case Else
                Dim segmentIndex As Integer
                If key.StartsWith("SEGMENT_", StringComparison.Ordinal) AndAlso Integer.TryParse(key.Substring("SEGMENT_".Length), segmentIndex) Then
                    Return UiTextManager.UiTextFormatNamed("TGX_0005_0404", "Segment {no}", New Dictionary(Of String, String) From {{"no", (segmentIndex + 1).ToString()}})
                End If
                Return key
        End Select
    End Function

    ''' <summary>
    ''' On application exit, owner closing or system shutdown the form really closes. A user close
    ''' asks for confirmation and then only hides the form, which keeps the instance and its state.
    ''' Any other reason also closes it.
    ''' </summary>
    Private Sub frmStats_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Dim reason As CloseReason = e.CloseReason
        CM.DebOut("[FRM][CLO][ING][STS]", CM.LVL_INFO)
        If isAppExit OrElse reason = CloseReason.ApplicationExitCall OrElse reason = CloseReason.FormOwnerClosing OrElse reason = CloseReason.MdiFormClosing OrElse reason = CloseReason.TaskManagerClosing OrElse reason = CloseReason.WindowsShutDown Then
            CM.DebOut("[FRM][CLO][EXT][STS]", CM.LVL_INFO)
            e.Cancel = False
        ElseIf reason = CloseReason.UserClosing Then
            CM.DebOut("[FRM][CLO][STS][×]", CM.LVL_INFO)
            ' When the user declines, the close is cancelled and the form stays visible.
            If Not ConfirmDialogs.ConfirmClose() Then
                e.Cancel = True
                Return
            End If
            ' The close is still cancelled, and the form is hidden instead; the main menu check is
            ' cleared so it matches.
            e.Cancel = True
            Me.Hide()
            MainForm.mnuMapStats.Checked = False
        Else
            CM.DebOut("[FRM][CLO][STS]", CM.LVL_INFO)
            e.Cancel = False
        End If
    End Sub


    ''' <summary>
    ''' Drops the main form's reference, so a fresh instance is needed after a real close.
    ''' </summary>
    Private Sub frmStats_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        timStatsExt.Stop()
        MainForm.statsForm = Nothing
        CM.DebOut("[FRM][CLO][END][STS]", CM.LVL_INFO)
    End Sub

    Public Function isShow() As Boolean
        Return Me.Visible
    End Function

    ''' <summary>
    ''' The main window's entries. The whole track and a selection of two or more rows are rows of
    ''' the same rebuild (DATA and SELECT), so both request it. lvw is always lvwGpx.
    ''' </summary>
    Public Sub BuildStats_ALL(lvw As ListView)
        RequestStatsExtUpdate()
    End Sub

    Public Sub BuildStats_BySelection(lvw As ListView)
        RequestStatsExtUpdate()
    End Sub

    ''' <summary>
    ''' The walk window's entry updates only the WALK row. A hidden window is rebuilt in full, WALK
    ''' row included, when it is shown.
    ''' </summary>
    Public Sub BuildStats_Walk(lvw As ListView, startIdx As Integer, endIdx As Integer, flg As Boolean)
        UpdateStatsExtWalk(startIdx, endIdx)
    End Sub

    ''' <summary>
    ''' Builds the 31 columns in statsExtColumnKeys order, then the menus and header labels. Sensor
    ''' groups start hidden until data shows they are present.
    ''' </summary>
    Private Sub SetupStatsExtListViewSample()
        lvwStats.BeginUpdate()
        Try
            lvwStats.Columns.Clear()
            lvwStats.Items.Clear()

            AddStatsExtColumn("", 50, HorizontalAlignment.Left)
            AddStatsExtColumn("Name", 96, HorizontalAlignment.Left)
            AddStatsExtColumn("Range", 90, HorizontalAlignment.Center)
            AddStatsExtColumn("Distance", 72, HorizontalAlignment.Right)
            AddStatsExtColumn("Time", 102, HorizontalAlignment.Left)
            AddStatsExtColumn("Avg", 54, HorizontalAlignment.Right)
            AddStatsExtColumn("Min", 54, HorizontalAlignment.Right)
            AddStatsExtColumn("Max", 54, HorizontalAlignment.Right)
            AddStatsExtColumn("Avg", 54, HorizontalAlignment.Right)
            AddStatsExtColumn("Min", 54, HorizontalAlignment.Right)
            AddStatsExtColumn("Max", 54, HorizontalAlignment.Right)
            AddStatsExtColumn("Total", 58, HorizontalAlignment.Right)
            AddStatsExtColumn("Avg", 54, HorizontalAlignment.Right)
            AddStatsExtColumn("Min", 54, HorizontalAlignment.Right)
            AddStatsExtColumn("Max", 54, HorizontalAlignment.Right)
            AddStatsExtColumn("Total", 58, HorizontalAlignment.Right)
            AddStatsExtColumn("Avg", 54, HorizontalAlignment.Right)
            AddStatsExtColumn("Min", 54, HorizontalAlignment.Right)
            AddStatsExtColumn("Max", 54, HorizontalAlignment.Right)
            AddStatsExtColumn("Avg", 54, HorizontalAlignment.Right)
            AddStatsExtColumn("Min", 54, HorizontalAlignment.Right)
            AddStatsExtColumn("Max", 54, HorizontalAlignment.Right)
            AddStatsExtColumn("Avg", 54, HorizontalAlignment.Right)
            AddStatsExtColumn("Min", 54, HorizontalAlignment.Right)
            AddStatsExtColumn("Max", 54, HorizontalAlignment.Right)
            AddStatsExtColumn("Avg", 54, HorizontalAlignment.Right)
            AddStatsExtColumn("Min", 54, HorizontalAlignment.Right)
            AddStatsExtColumn("Max", 54, HorizontalAlignment.Right)
            AddStatsExtColumn("Avg", 54, HorizontalAlignment.Right)
            AddStatsExtColumn("Min", 54, HorizontalAlignment.Right)
            AddStatsExtColumn("Max", 54, HorizontalAlignment.Right)
            ' Widths are stored before the sensor groups are hidden, so the design widths remain
            ' available to restore them.
            SaveStatsExtColumnWidths()
            SetupStatsExtContextMenu()
            SetupStatsExtGroupHeader()
            ' Groups 4..7 start hidden; with no sensor known present yet,
            ' SetStatsExtColumnGroupVisible would force them hidden anyway.
            For I = 4 To 7
                SetStatsExtColumnGroupVisible(I, False)
            Next
        Finally
            lvwStats.EndUpdate()
        End Try
    End Sub

    ''' <summary>
    ''' The column name comes from statsExtColumnKeys at the current column count, so columns must
    ''' be added in key order.
    ''' </summary>
    Private Sub AddStatsExtColumn(text As String, width As Integer, align As HorizontalAlignment)
        Dim col As New ColumnHeader()
        col.Name = statsExtColumnKeys(lvwStats.Columns.Count)
        col.Text = text
        col.Width = width
        col.TextAlign = align
        lvwStats.Columns.Add(col)
    End Sub

    Private Sub SetStatsExtColumnGroupColor(item As ListViewItem)
        SetStatsExtSubItemBackColor(item, 5, 7, Color.FromArgb(245, 249, 253))
        SetStatsExtSubItemBackColor(item, 8, 10, Color.FromArgb(248, 247, 242))
        SetStatsExtSubItemBackColor(item, 11, 14, Color.FromArgb(244, 249, 244))
        SetStatsExtSubItemBackColor(item, 15, 18, Color.FromArgb(250, 245, 245))
        SetStatsExtSubItemBackColor(item, 19, 21, Color.FromArgb(247, 245, 250))
        SetStatsExtSubItemBackColor(item, 22, 24, Color.FromArgb(245, 248, 250))
        SetStatsExtSubItemBackColor(item, 25, 27, Color.FromArgb(250, 248, 243))
        SetStatsExtSubItemBackColor(item, 28, 30, Color.FromArgb(245, 249, 247))
    End Sub

    ''' <summary>
    ''' Indexes beyond the item's cell count are skipped, so the range can exceed the cells present.
    ''' </summary>
    Private Sub SetStatsExtSubItemBackColor(item As ListViewItem, startIndex As Integer, endIndex As Integer, backColor As Color)
        For I = startIndex To endIndex
            If I < item.SubItems.Count Then item.SubItems(I).BackColor = backColor
        Next
    End Sub

    Private Sub SaveStatsExtColumnWidths()
        For I = 0 To lvwStats.Columns.Count - 1
            statsExtColumnWidths(I) = lvwStats.Columns(I).Width
        Next
    End Sub

    ''' <summary>
    ''' Creates both menus. Only the column menu items get CheckedChanged handlers; the row menu
    ''' items get Click handlers.
    ''' </summary>
    Private Sub SetupStatsExtContextMenu()
        statsExtColumnContextMenu = New ContextMenuStrip()
        statsExtRowContextMenu = New ContextMenuStrip()

        Dim columnsMenu As New ToolStripMenuItem(UiTextManager.UiTextGetDefault("TGX_0005_0300", "Columns"))
        AddStatsExtColumnMenuItem(columnsMenu, UiTextManager.UiTextGetDefault("TGX_0005_0301", "Speed"), 0)
        AddStatsExtColumnMenuItem(columnsMenu, UiTextManager.UiTextGetDefault("TGX_0005_0302", "Elevation"), 1)
        AddStatsExtColumnMenuItem(columnsMenu, UiTextManager.UiTextGetDefault("TGX_0005_0303", "Gain"), 2)
        AddStatsExtColumnMenuItem(columnsMenu, UiTextManager.UiTextGetDefault("TGX_0005_0304", "Loss"), 3)
        AddStatsExtColumnMenuItem(columnsMenu, UiTextManager.UiTextGetDefault("TGX_0005_0305", "Heart Rate"), 4)
        AddStatsExtColumnMenuItem(columnsMenu, UiTextManager.UiTextGetDefault("TGX_0005_0306", "Cadence"), 5)
        AddStatsExtColumnMenuItem(columnsMenu, UiTextManager.UiTextGetDefault("TGX_0005_0307", "Power"), 6)
        AddStatsExtColumnMenuItem(columnsMenu, UiTextManager.UiTextGetDefault("TGX_0005_0308", "Air Temp"), 7)
        statsExtColumnContextMenu.Items.Add(columnsMenu)

        Dim copyItem As New ToolStripMenuItem(UiTextManager.UiTextGetDefault("TGX_0005_0309", "Copy to Clipboard"))
        Dim selectAllItem As New ToolStripMenuItem(UiTextManager.UiTextGetDefault("TGX_0005_0310", "Select All"))
        Dim clearSelectionItem As New ToolStripMenuItem(UiTextManager.UiTextGetDefault("TGX_0005_0311", "Clear Selection"))
        AddHandler copyItem.Click, AddressOf StatsExtCopy_Click
        AddHandler selectAllItem.Click, AddressOf StatsExtSelectAll_Click
        AddHandler clearSelectionItem.Click, AddressOf StatsExtClearSelection_Click
        statsExtRowContextMenu.Items.Add(copyItem)
        statsExtRowContextMenu.Items.Add(selectAllItem)
        statsExtRowContextMenu.Items.Add(clearSelectionItem)
    End Sub

    ''' <summary>
    ''' Groups 0..3 start checked and enabled. Sensor groups start unchecked and disabled until
    ''' ApplyStatsExtSensorColumns finds data. The Tag holds the group number read by the handler.
    ''' </summary>
    Private Sub AddStatsExtColumnMenuItem(parentMenu As ToolStripMenuItem, text As String, groupNo As Integer)
        Dim item As New ToolStripMenuItem(text)
        item.Checked = groupNo < 4
        item.Enabled = groupNo < 4
        item.CheckOnClick = True
        item.Tag = groupNo
        AddHandler item.CheckedChanged, AddressOf StatsExtColumnMenu_CheckedChanged
        parentMenu.DropDownItems.Add(item)
    End Sub

    ''' <summary>
    ''' Records a user toggle as the group's preference and applies it. Changes made while
    ''' statsExtLayoutBusy is set come from code and are ignored.
    ''' </summary>
    Private Sub StatsExtColumnMenu_CheckedChanged(sender As Object, e As EventArgs)
        Dim item As ToolStripMenuItem = TryCast(sender, ToolStripMenuItem)
        If item Is Nothing OrElse item.Tag Is Nothing OrElse statsExtLayoutBusy Then Exit Sub

        Dim groupNo As Integer = CInt(item.Tag)
        statsExtGroupVisible(groupNo) = item.Checked
        SetStatsExtColumnGroupVisible(groupNo, item.Checked)
    End Sub

    ''' <summary>
    ''' Shows or hides every column of a group by switching its width between the stored width and
    ''' 0. A sensor group stays hidden while its sensor is absent. The earlier busy state is
    ''' restored so nesting works, and LayoutStatsExtGroupHeader then does nothing if an outer batch
    ''' is still running.
    ''' </summary>
    Private Sub SetStatsExtColumnGroupVisible(groupNo As Integer, visible As Boolean)
        If groupNo < 0 OrElse groupNo >= statsExtColumnRanges.Length Then Exit Sub
        If groupNo >= 4 Then visible = visible AndAlso statsExtSensorAvailable(groupNo - 4)

        Dim oldLayoutBusy As Boolean = statsExtLayoutBusy
        statsExtLayoutBusy = True
        Dim firstColumnIdx As Integer = statsExtColumnRanges(groupNo)(0)
        Dim lastColumnIdx As Integer = statsExtColumnRanges(groupNo)(1)
        lvwStats.BeginUpdate()
        Try
            For statsExtColumnIndex = firstColumnIdx To lastColumnIdx
                If visible Then
                    statsExtColumnHidden(statsExtColumnIndex) = False
                    If lvwStats.Columns(statsExtColumnIndex).Width <> statsExtColumnWidths(statsExtColumnIndex) Then
                        lvwStats.Columns(statsExtColumnIndex).Width = statsExtColumnWidths(statsExtColumnIndex)
                    End If
                Else
                    ' Before a column shrinks to 0, its current positive width is saved so showing
                    ' the group restores it.
                    If lvwStats.Columns(statsExtColumnIndex).Width > 0 Then statsExtColumnWidths(statsExtColumnIndex) = lvwStats.Columns(statsExtColumnIndex).Width
                    statsExtColumnHidden(statsExtColumnIndex) = True
                    If lvwStats.Columns(statsExtColumnIndex).Width <> 0 Then lvwStats.Columns(statsExtColumnIndex).Width = 0
                End If
            Next
        Finally
            statsExtLayoutBusy = oldLayoutBusy
            lvwStats.EndUpdate()
        End Try
        LayoutStatsExtGroupHeader()
    End Sub

    ''' <summary>
    ''' Copies the selected rows with tab-separated cells.
    ''' </summary>
    Private Sub StatsExtCopy_Click(sender As Object, e As EventArgs)
        ListViewUtils.CopySelectedRowsToClipboard(lvwStats, True, vbTab)
    End Sub

    Private Sub StatsExtSelectAll_Click(sender As Object, e As EventArgs)
        lvwStats.BeginUpdate()
        Try
            For Each item As ListViewItem In lvwStats.Items
                item.Selected = True
            Next
        Finally
            lvwStats.EndUpdate()
        End Try
    End Sub

    ''' <summary>
    ''' After clearing the list selection, 0 is also sent to the map, the same value a non-segment
    ''' row sends.
    ''' </summary>
    Private Sub StatsExtClearSelection_Click(sender As Object, e As EventArgs)
        lvwStats.SelectedItems.Clear()
        If MainForm IsNot Nothing AndAlso MainForm.mapForm IsNot Nothing Then
            MainForm.mapForm.SelectColorSegmentFromStats(0)
        End If
    End Sub

    ''' <summary>
    ''' Reacts only to a single selected row. A segment row sends its 1-based number (SEGMENT_2
    ''' sends 3), and any other row sends 0. Selections made by SelectStatsExtSegment are ignored.
    ''' </summary>
    Private Sub lvwStats_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lvwStats.SelectedIndexChanged
        If statsExtSegmentLinkBusy Then Exit Sub
        If MainForm Is Nothing OrElse MainForm.mapForm Is Nothing Then Exit Sub
        If lvwStats.SelectedItems.Count = 0 OrElse lvwStats.SelectedItems.Count <> 1 Then Exit Sub

        Dim selectedRow = TryCast(lvwStats.SelectedItems(0).Tag, T_STATS_EXT_ROW)
        Dim segmentNo As Integer = 0
        If selectedRow IsNot Nothing AndAlso selectedRow.Key.StartsWith("SEGMENT_") Then
            Dim segmentIdx As Integer
            If Integer.TryParse(selectedRow.Key.Substring("SEGMENT_".Length), segmentIdx) Then
                segmentNo = segmentIdx + 1
            End If
        End If
        MainForm.mapForm.SelectColorSegmentFromStats(segmentNo)
    End Sub

    ''' <summary>
    ''' Cancels a drag that would widen a hidden column, so hidden groups stay at width 0.
    ''' </summary>
    Private Sub lvwStats_ColumnWidthChanging(sender As Object, e As ColumnWidthChangingEventArgs) Handles lvwStats.ColumnWidthChanging
        If e.ColumnIndex >= 0 AndAlso e.ColumnIndex < statsExtColumnHidden.Length AndAlso statsExtColumnHidden(e.ColumnIndex) AndAlso e.NewWidth > 0 Then
            e.Cancel = True
            e.NewWidth = 0
        End If
    End Sub

    ''' <summary>
    ''' Clears and rebuilds the eight group labels with the same colors as their columns. Height and
    ''' position follow the list's row height and column widths.
    ''' </summary>
    Private Sub SetupStatsExtGroupHeader()
        pnlStatsGroupHeader.Controls.Clear()
        pnlStatsGroupHeader.BackColor = Color.White
        CreateStatsExtGroupHeaderLabel(0, UiTextManager.UiTextGetDefault("TGX_0005_0204", "Speed"), Color.FromArgb(245, 249, 253))
        CreateStatsExtGroupHeaderLabel(1, UiTextManager.UiTextGetDefault("TGX_0005_0208", "Elevation"), Color.FromArgb(248, 247, 242))
        CreateStatsExtGroupHeaderLabel(2, UiTextManager.UiTextGetDefault("TGX_0005_0212", "Gain"), Color.FromArgb(244, 249, 244))
        CreateStatsExtGroupHeaderLabel(3, UiTextManager.UiTextGetDefault("TGX_0005_0217", "Loss"), Color.FromArgb(250, 245, 245))
        CreateStatsExtGroupHeaderLabel(4, UiTextManager.UiTextGetDefault("TGX_0005_0222", "Heart Rate"), Color.FromArgb(247, 245, 250))
        CreateStatsExtGroupHeaderLabel(5, UiTextManager.UiTextGetDefault("TGX_0005_0226", "Cadence"), Color.FromArgb(245, 248, 250))
        CreateStatsExtGroupHeaderLabel(6, UiTextManager.UiTextGetDefault("TGX_0005_0230", "Power"), Color.FromArgb(250, 248, 243))
        CreateStatsExtGroupHeaderLabel(7, UiTextManager.UiTextGetDefault("TGX_0005_0234", "Air Temp"), Color.FromArgb(245, 249, 247))
        AdjustStatsExtGroupHeaderHeight()
        LayoutStatsExtGroupHeader()
    End Sub

    ''' <summary>
    ''' The label is stored by group number and gets right-click and separator painting handlers.
    ''' </summary>
    Private Sub CreateStatsExtGroupHeaderLabel(groupNo As Integer, text As String, backColor As Color)
        Dim label As New Label
        label.Text = text
        label.TextAlign = ContentAlignment.MiddleCenter
        label.BackColor = backColor
        label.BorderStyle = BorderStyle.None
        label.AutoEllipsis = True
        label.Height = pnlStatsGroupHeader.ClientSize.Height
        AddHandler label.MouseUp, AddressOf StatsExtGroupHeader_MouseUp
        AddHandler label.Paint, AddressOf StatsExtGroupHeaderLabel_Paint
        statsExtGroupHeaderLabels(groupNo) = label
        pnlStatsGroupHeader.Controls.Add(label)
    End Sub

    ''' <summary>
    ''' Draws a 1-pixel right and bottom separator matching the column header lines; the left edge
    ''' of the first group is drawn by the panel.
    ''' </summary>
    Private Sub StatsExtGroupHeaderLabel_Paint(sender As Object, e As PaintEventArgs)
        Dim label As Label = TryCast(sender, Label)
        If label Is Nothing OrElse label.ClientSize.Width <= 0 OrElse label.ClientSize.Height <= 0 Then Exit Sub
        Dim separatorColor As Color = Color.FromArgb(225, 225, 225)
        Using separatorBrush As New SolidBrush(separatorColor)
            e.Graphics.FillRectangle(separatorBrush, label.ClientSize.Width - 1, 0, 1, label.ClientSize.Height)
        End Using
        Using separatorBrush As New SolidBrush(separatorColor)
            e.Graphics.FillRectangle(separatorBrush, 0, label.ClientSize.Height - 1, label.ClientSize.Width, 1)
        End Using
    End Sub

    ''' <summary>
    ''' Needs at least one list item to measure a row, so with an empty list the panel keeps its
    ''' current height.
    ''' </summary>
    Private Sub AdjustStatsExtGroupHeaderHeight()
        If lvwStats.Items.Count = 0 Then Exit Sub
        Dim rowHeight As Integer = lvwStats.GetItemRect(0).Height
        If rowHeight > 0 Then pnlStatsGroupHeader.Height = rowHeight
    End Sub

    ''' <summary>
    ''' A right click on a group label opens the column menu at the click point.
    ''' </summary>
    Private Sub StatsExtGroupHeader_MouseUp(sender As Object, e As MouseEventArgs)
        If e.Button <> MouseButtons.Right OrElse statsExtColumnContextMenu Is Nothing Then Exit Sub
        Dim control As Control = TryCast(sender, Control)
        If control IsNot Nothing Then statsExtColumnContextMenu.Show(control, e.Location)
    End Sub

    Private Sub pnlStatsGroupHeader_MouseUp(sender As Object, e As MouseEventArgs) Handles pnlStatsGroupHeader.MouseUp
        If e.Button <> MouseButtons.Right OrElse statsExtColumnContextMenu Is Nothing Then Exit Sub
        statsExtColumnContextMenu.Show(pnlStatsGroupHeader, e.Location)
    End Sub

    Private Sub lvwStats_ColumnHeaderRightClick(sender As Object, e As MouseEventArgs) Handles lvwStats.ColumnHeaderRightClick
        If statsExtColumnContextMenu Is Nothing Then Exit Sub
        statsExtColumnContextMenu.Show(lvwStats, e.Location)
    End Sub

    ''' <summary>
    ''' The row menu opens only when the right click hits an item.
    ''' </summary>
    Private Sub lvwStats_MouseUp_ContextMenu(sender As Object, e As MouseEventArgs) Handles lvwStats.MouseUp
        If e.Button <> MouseButtons.Right OrElse statsExtRowContextMenu Is Nothing OrElse lvwStats.HitTest(e.Location).Item Is Nothing Then Exit Sub
        statsExtRowContextMenu.Show(lvwStats, e.Location)
    End Sub

    ''' <summary>
    ''' DPI startup and header layout run here, once the form has its real size.
    ''' </summary>
    Private Sub frmStatsExt_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        ApplyToolStripDpiStartup(Me, GetDeviceDpi(Me))
        AdjustStatsExtGroupHeaderHeight()
        LayoutStatsExtGroupHeader()
    End Sub

    ''' <summary>
    ''' Places each label over its group: left is the summed width of the preceding columns minus
    ''' the horizontal scroll. With columns 0..4 at 50+96+90+72+102 = 410 and scroll 100, the speed
    ''' label sits at 310 with width 3*54 = 162. Groups with zero width are hidden.
    ''' </summary>
    Private Sub LayoutStatsExtGroupHeader()
        If statsExtLayoutBusy OrElse lvwStats.Columns.Count = 0 Then Exit Sub

        Dim horizontalScroll As Integer = lvwStats.GetHorizontalScrollPosition()
        For groupNo = 0 To statsExtColumnRanges.Length - 1
            Dim label = statsExtGroupHeaderLabels(groupNo)
            If label Is Nothing Then Continue For

            Dim firstColumn As Integer = statsExtColumnRanges(groupNo)(0)
            Dim lastColumn As Integer = statsExtColumnRanges(groupNo)(1)
            Dim groupLeft As Integer = 0
            Dim groupWidth As Integer = 0
            For statsExtColumnIndex = 0 To firstColumn - 1
                groupLeft += lvwStats.Columns(statsExtColumnIndex).Width
            Next
            For statsExtColumnIndex = firstColumn To lastColumn
                groupWidth += lvwStats.Columns(statsExtColumnIndex).Width
            Next

            label.Left = groupLeft - horizontalScroll
            label.Top = 0
            label.Width = groupWidth
            label.Height = pnlStatsGroupHeader.ClientSize.Height
            label.Visible = groupWidth > 0
        Next
        pnlStatsGroupHeader.Invalidate()
    End Sub

    ''' <summary>
    ''' Draws a 1-pixel line just left of the first visible group, because the labels draw only
    ''' their right and bottom edges. Nothing is drawn when no group is visible or the line falls
    ''' outside the panel.
    ''' </summary>
    Private Sub pnlStatsGroupHeader_Paint(sender As Object, e As PaintEventArgs) Handles pnlStatsGroupHeader.Paint
        Dim firstVisibleGroupHeader As Integer = -1
        For groupNo = 0 To statsExtColumnRanges.Length - 1
            Dim firstColumn As Integer = statsExtColumnRanges(groupNo)(0)
            Dim lastColumn As Integer = statsExtColumnRanges(groupNo)(1)
            Dim width As Integer = 0
            For statsExtColumnIndex = firstColumn To lastColumn
                width += lvwStats.Columns(statsExtColumnIndex).Width
            Next
            If width > 0 Then
                firstVisibleGroupHeader = groupNo
                Exit For
            End If
        Next
        If firstVisibleGroupHeader < 0 Then Exit Sub

        Dim firstVisibleColumn As Integer = statsExtColumnRanges(firstVisibleGroupHeader)(0)
        Dim firstVisibleColumnLeft As Integer = 0
        For statsExtColumnIndex = 0 To firstVisibleColumn - 1
            firstVisibleColumnLeft += lvwStats.Columns(statsExtColumnIndex).Width
        Next
        firstVisibleColumnLeft -= lvwStats.GetHorizontalScrollPosition()

        Dim lineLeft As Integer = firstVisibleColumnLeft - 1
        If lineLeft < 0 OrElse lineLeft >= pnlStatsGroupHeader.ClientSize.Width Then Exit Sub
        Using lineBrush As New SolidBrush(Color.FromArgb(225, 225, 225))
            e.Graphics.FillRectangle(lineBrush, lineLeft, 0, 1, pnlStatsGroupHeader.ClientSize.Height)
        End Using
    End Sub

    ''' <summary>
    ''' Only a visible column with a positive width updates its stored width, so hiding a column
    ''' never overwrites the stored width with 0.
    ''' </summary>
    Private Sub lvwStats_ColumnWidthChanged_GroupHeader(sender As Object, e As ColumnWidthChangedEventArgs) Handles lvwStats.ColumnWidthChanged
        If e.ColumnIndex >= 0 AndAlso e.ColumnIndex < statsExtColumnHidden.Length AndAlso Not statsExtColumnHidden(e.ColumnIndex) AndAlso lvwStats.Columns(e.ColumnIndex).Width > 0 Then statsExtColumnWidths(e.ColumnIndex) = lvwStats.Columns(e.ColumnIndex).Width
        LayoutStatsExtGroupHeader()
    End Sub

    ''' <summary>
    ''' Keeps the labels aligned with the columns as the list scrolls sideways.
    ''' </summary>
    Private Sub lvwStats_HorizontalScrollChanged(sender As Object, e As EventArgs) Handles lvwStats.HorizontalScrollChanged
        LayoutStatsExtGroupHeader()
    End Sub

    Private Sub lvwStats_SizeChanged_GroupHeader(sender As Object, e As EventArgs) Handles lvwStats.SizeChanged
        LayoutStatsExtGroupHeader()
    End Sub

    Private Sub pnlStatsGroupHeader_SizeChanged(sender As Object, e As EventArgs) Handles pnlStatsGroupHeader.SizeChanged
        LayoutStatsExtGroupHeader()
    End Sub

    ''' <summary>
    ''' Paints the column headers with the same group colors as the cells, a right and bottom
    ''' separator, and centered single-line text that ends in an ellipsis when it is too long.
    ''' </summary>
    Private Sub lvwStats_DrawColumnHeader(sender As Object, e As DrawListViewColumnHeaderEventArgs) Handles lvwStats.DrawColumnHeader
        Dim backColor As Color = GetStatsExtColumnHeaderBackColor(e.ColumnIndex)
        Using backBrush As New SolidBrush(backColor)
            e.Graphics.FillRectangle(backBrush, e.Bounds)
        End Using

        Using separatorPen As New Pen(Color.FromArgb(225, 225, 225))
            e.Graphics.DrawLine(separatorPen, e.Bounds.Right - 1, e.Bounds.Top, e.Bounds.Right - 1, e.Bounds.Bottom - 1)
            e.Graphics.DrawLine(separatorPen, e.Bounds.Left, e.Bounds.Bottom - 1, e.Bounds.Right - 1, e.Bounds.Bottom - 1)
        End Using

        Dim textBounds As Rectangle = e.Bounds
        TextRenderer.DrawText(e.Graphics, e.Header.Text, e.Font, textBounds, SystemColors.ControlText, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.SingleLine Or TextFormatFlags.EndEllipsis)
    End Sub

    ''' <summary>
    ''' Items and cells use default drawing; only the headers are drawn by hand.
    ''' </summary>
    Private Sub lvwStats_DrawItem(sender As Object, e As DrawListViewItemEventArgs) Handles lvwStats.DrawItem
        e.DrawDefault = True
    End Sub

    Private Sub lvwStats_DrawSubItem(sender As Object, e As DrawListViewSubItemEventArgs) Handles lvwStats.DrawSubItem
        e.DrawDefault = True
    End Sub

    ''' <summary>
    ''' Header background per column. The ranges must match statsExtColumnRanges and
    ''' SetStatsExtColumnGroupColor; columns outside any group are white.
    ''' </summary>
    Private Function GetStatsExtColumnHeaderBackColor(columnIndex As Integer) As Color
        Select Case columnIndex
            Case 5 To 7 : Return Color.FromArgb(245, 249, 253)
            Case 8 To 10 : Return Color.FromArgb(248, 247, 242)
            Case 11 To 14 : Return Color.FromArgb(244, 249, 244)
            Case 15 To 18 : Return Color.FromArgb(250, 245, 245)
            Case 19 To 21 : Return Color.FromArgb(247, 245, 250)
            Case 22 To 24 : Return Color.FromArgb(245, 248, 250)
            Case 25 To 27 : Return Color.FromArgb(250, 248, 243)
            Case 28 To 30 : Return Color.FromArgb(245, 249, 247)
            Case Else : Return Color.White
        End Select
    End Function

    ''' <summary>
    ''' Hours are not wrapped at 24, so 26 h 5 min 3.25 s is shown as "26:05:03.250".
    ''' </summary>
    Private Function FormatStatsExtElapsedTime(value As TimeSpan) As String
        Return CLng(Math.Floor(value.TotalHours)).ToString("00") & ":" & _
               value.Minutes.ToString("00") & ":" & _
               value.Seconds.ToString("00") & "." & _
               value.Milliseconds.ToString("000")
    End Function

End Class
