' Computes a grade percentage (rise divided by run, times 100) for each track point stored as the
' Tag of a ListView row, then writes the results back to those row objects and to the LVW_SLOP
' column. AssignSlope copies every row's Tag into a list in row order. AssignSlope_Calc uses the
' mode to pick an algorithm and returns one slope per row. AssignSlope_Render then copies that
' array into the rows. The chart mode resamples elevation at fixed distance steps, smooths it and
' measures each row's grade over a trailing distance, and it asks for confirmation through
' CM.ConfirmMsg when the estimated sample count is large. Calculation and rendering each wrap
' their work in PROGRESS_BEGIN and PROGRESS_END calls.
Imports System.Globalization

Module GpxSlope

    '---------------------------------------------------------------------------
    'スロープ計算・操作を共通化するメソッドのモジュール
    '---------------------------------------------------------------------------
    Public Const SLOPE_CHART_WARN_SAMPLE_COUNT As Integer = 1000

    ''' <summary>
    ''' The whole slope series is always computed, even when rowIndex selects one row, because every
    ''' algorithm derives a row's value from its neighbours; rowIndex only narrows what gets
    ''' rendered. The distance argument is passed on as the segment length used by distance mode.
    ''' </summary>
    Public Sub AssignSlope(lvw As ListView, mode As Integer, windowSize As Integer, gapMeters As Double, distance As Double, mainForm As frmMain, Optional tgt As String = "MAIN", Optional rowIndex As Integer = -1)

        ' An empty ListView does nothing at all, which also keeps AssignSlope_Render from throwing
        ' on a list with zero items.
        If lvw Is Nothing OrElse lvw.Items.Count = 0 Then Exit Sub
        ' -1 means "all rows"; any other value must be a valid row index, or the call throws
        ' before any work is done.
        If rowIndex <> -1 Then
            If rowIndex < 0 OrElse rowIndex >= lvw.Items.Count Then
                Throw New ArgumentOutOfRangeException(NameOf(rowIndex))
            End If
        End If

        '
        '１．スロープ算出
        '
        Dim rows As New List(Of frmMain.T_GPX_LISTITEM)(lvw.Items.Count)
        ' Tags are collected in row order so that index r of the slope array matches ListView row
        ' r; a missing or wrongly typed Tag aborts the call instead of leaving a gap that would
        ' shift every later index.
        For r = 0 To lvw.Items.Count - 1
            Dim t = TryCast(lvw.Items(r).Tag, frmMain.T_GPX_LISTITEM)
            If t Is Nothing Then Throw New InvalidOperationException($"lvw.Items({r}).Tag is Nothing")
            rows.Add(t)
        Next
        Dim slopes() As Double = AssignSlope_Calc(rows, mode, windowSize, gapMeters, distance, False, tgt)

        '
        '２．レンダリング
        '
        Dim rStart As Integer
        Dim rEnd As Integer
        ' For a single row both bounds are rowIndex; otherwise an end of -1 tells the renderer to
        ' run through the last row.
        If rowIndex >= 0 Then
            rStart = rowIndex
            rEnd = rowIndex
        Else
            rStart = 0
            rEnd = -1
        End If
        AssignSlope_Render(lvw, slopes, gapMeters, rStart, rEnd, tgt)

    End Sub

    ''' <summary>
    ''' Estimates up to SLOPE_CHART_WARN_SAMPLE_COUNT pass without a prompt: 1000 returns True at
    ''' once, while 1001 shows the message and returns True only if CM.ConfirmMsg answers
    ''' DialogResult.Yes. The count is formatted with N0 in the current culture, so 12345 appears as
    ''' 12,345 under an English locale.
    ''' </summary>
    Private Function ConfirmSlopeChartCalculation(sampleCountEstimate As Integer) As Boolean

        If sampleCountEstimate <= SLOPE_CHART_WARN_SAMPLE_COUNT Then Return True

        Return CM.ConfirmMsg(
            "Chart slope calculation may take a long time." & vbCrLf &
            "Estimated samples: " & sampleCountEstimate.ToString("N0", CultureInfo.CurrentCulture) & vbCrLf & vbCrLf &
            "Continue?",
            "Slope Calculation") = DialogResult.Yes

    End Function

    ''' <summary>
    ''' Returns an array with the same length as rows, or an empty array for empty input. Each mode
    ''' validates its inputs first, and a failed check turns the whole result into NaN, which the
    ''' renderer shows as blank cells rather than partial values.
    ''' </summary>
    Public Function AssignSlope_Calc(rows As IList(Of frmMain.T_GPX_LISTITEM),
                                 mode As Integer, windowSize As Integer, gapMeters As Double, segmentMeters As Double,
                                 Optional flgNoProgress As Boolean = False, Optional tgt As String = "MAIN") As Double()

        If rows Is Nothing OrElse rows.Count = 0 Then Return Array.Empty(Of Double)()
        CM.DebOut($"[SLP][CAL][Mode:{mode}][Win:{windowSize}][Gap:{gapMeters}][Seg:{segmentMeters}][NoPrg:{flgNoProgress}]", CM.LVL_DEBUG)

        Select Case mode
            Case SLOPE_MODE_NONE
                ' A new Double array is zero-filled, so "no slope" mode renders every row as 0.00,
                ' not as blank.
                Return New Double(rows.Count - 1) {}
            Case SLOPE_MODE_RAW
                ' The gap-based modes need every Gap from row 1 onward to be a finite number.
                If Not CanCalcSlopeByGap(rows) Then
                    Return CreateNaNSlopeArray(rows.Count)
                End If
                Return CalcSlopeRawRows(rows, gapMeters, flgNoProgress, tgt)
            Case SLOPE_MODE_SMOOTH '    平滑化
                If Not CanCalcSlopeByGap(rows) Then
                    Return CreateNaNSlopeArray(rows.Count)
                End If
                ' Values below 2 are raised to 2 here; CalcSlopeSmoothRows applies the same floor
                ' again.
                If windowSize < 2 Then windowSize = 2 '   ※範囲のチェック・補正
                Return CalcSlopeSmoothRows(rows, windowSize, gapMeters, flgNoProgress, tgt)
            Case SLOPE_MODE_DISTANCE '    距離単位
                If Not CanCalcSlopeByGap(rows) Then
                    Return CreateNaNSlopeArray(rows.Count)
                End If
                If segmentMeters <= 0 Then segmentMeters = 10 '★ゼロ除算対策
                Return CalcSlopeByDistanceRows(rows, segmentMeters, gapMeters, flgNoProgress, tgt)
            ' Segment mode takes neither window nor segment length from the caller; its minimum
            ' length is SLOPE_GRADE_SEGMENT_MIN_DISTANCE_M.
            Case SLOPE_MODE_SEGMENT
                If Not CanCalcSlopeByGap(rows) Then
                    Return CreateNaNSlopeArray(rows.Count)
                End If
                Return CalcSlopeSegmentRows(rows, gapMeters, flgNoProgress, tgt)
            ' Chart mode validates Distance rather than Gap and uses the fixed
            ' SLOPE_CHART_DISTANCE_M as its grade distance, ignoring gapMeters and segmentMeters.
            Case SLOPE_MODE_CHART
                If Not CanCalcSlopeByDistance(rows) Then
                    Return CreateNaNSlopeArray(rows.Count)
                End If
                Return CalcSlopeChartRows(rows, SLOPE_CHART_DISTANCE_M, flgNoProgress, tgt)

        End Select
        '想定外のパラメータ
        If Not CanCalcSlopeByGap(rows) Then
            Return CreateNaNSlopeArray(rows.Count)
        End If
        Return CalcSlopeRawRows(rows, gapMeters, flgNoProgress, tgt)

    End Function

    ''' <summary>
    ''' NaN marks "no value": AssignSlope_Render writes an empty string for it.
    ''' </summary>
    Private Function CreateNaNSlopeArray(count As Integer) As Double()

        If count <= 0 Then Return Array.Empty(Of Double)()

        Dim slopes(count - 1) As Double
        For r = 0 To slopes.Length - 1
            slopes(r) = Double.NaN
        Next
        Return slopes

    End Function

    ''' <summary>
    ''' A Nothing row throws rather than returning False. Row 0's Gap is not checked because the
    ''' gap-based algorithms read Gap only from row 1 onward.
    ''' </summary>
    Private Function CanCalcSlopeByGap(rows As IList(Of frmMain.T_GPX_LISTITEM)) As Boolean

        If rows Is Nothing OrElse rows.Count = 0 Then Return False

        For r = 0 To rows.Count - 1
            If rows(r) Is Nothing Then Throw New InvalidOperationException("rows contains Nothing")
        Next

        For r = 1 To rows.Count - 1
            Dim g = rows(r).Gap
            If Double.IsNaN(g) OrElse Double.IsInfinity(g) Then
                CM.DebOut($"[SLP][CAL][SKIP][Gap][I:{r}]", CM.LVL_DEBUG)
                Return False
            End If
        Next

        Return True

    End Function

    ''' <summary>
    ''' Every row, the first included, is checked, because chart sampling starts from row 0's
    ''' Distance. Only finiteness is tested here, not whether distances increase.
    ''' </summary>
    Private Function CanCalcSlopeByDistance(rows As IList(Of frmMain.T_GPX_LISTITEM)) As Boolean

        If rows Is Nothing OrElse rows.Count = 0 Then Return False

        For r = 0 To rows.Count - 1
            If rows(r) Is Nothing Then Throw New InvalidOperationException("rows contains Nothing")
            Dim d = rows(r).Distance
            If Double.IsNaN(d) OrElse Double.IsInfinity(d) Then
                CM.DebOut($"[SLP][CAL][SKIP][Distance][I:{r}]", CM.LVL_DEBUG)
                Return False
            End If
        Next

        Return True

    End Function

    ''' <summary>
    ''' Range rules: startIndex must be in 0..count-1; endIndex is -1 for the last row, otherwise a
    ''' valid index no smaller than startIndex; and slopes must reach the last drawn index.
    ''' Violations throw before anything is drawn.
    ''' </summary>
    Public Sub AssignSlope_Render(lvw As ListView, slopes() As Double, gapMeters As Double, startIndex As Integer, endIndex As Integer, Optional tgt As String = "MAIN")

        If lvw Is Nothing Then Throw New ArgumentNullException(NameOf(lvw))
        If slopes Is Nothing Then Throw New ArgumentNullException(NameOf(slopes))

        If lvw.Items.Count = 0 Then Throw New InvalidOperationException("lvw.Items.Count = 0")                        ' ★呼び出し側の契約
        If lvw.Columns.Count <= LVW_SLOP Then Throw New InvalidOperationException("LVW_SLOP column is missing")

        Dim cnt = lvw.Items.Count
        If startIndex < 0 OrElse startIndex >= cnt Then Throw New ArgumentOutOfRangeException(NameOf(startIndex))
        Dim lastIndex = If(endIndex = -1, cnt - 1, endIndex)
        If lastIndex < 0 OrElse lastIndex >= cnt Then Throw New ArgumentOutOfRangeException(NameOf(endIndex))
        If startIndex > lastIndex Then Throw New ArgumentOutOfRangeException(NameOf(startIndex))


        ' The row just before startIndex is also repainted: with startIndex 5 and endIndex 5, rows
        ' 4 and 5 are updated and totalCnt is 2. At startIndex 0 the anchor stays 0.
        Dim anchorIndex As Integer = Math.Max(0, startIndex - 1)
        Dim drawEnd As Integer = lastIndex

        ' Only the upper end needs checking, because anchorIndex is never below 0.
        If drawEnd >= slopes.Length Then Throw New ArgumentOutOfRangeException(NameOf(slopes))

        '
        '３．レンダリング
        '
        '   （ListView上の操作は毎行ごと遅延するので、一行ごとの操作はループ外に最低限）
        '
        Dim prgText = "Updating Slope GPX List"
        PROGRESS_BEGIN(prgText, False, tgt, False)
        Dim totalCnt As Integer = drawEnd - anchorIndex + 1

        ' The loop runs inside the lambda passed to ListViewBoost.WithRedrawSuspended; if a row
        ' throws, the rows before it keep their new values.
        ListViewBoost.WithRedrawSuspended(lvw, Sub()
                                                   Dim cnt2 As Integer = 0
                                                   For r = anchorIndex To drawEnd
                                                       Dim it As ListViewItem = lvw.Items(r)
                                                       If it Is Nothing Then Throw New InvalidOperationException($"lvw.Items({r}) is Nothing")
                                                       If it.SubItems.Count <= LVW_SLOP Then Throw New InvalidOperationException($"SubItems不足 idx={r} col={LVW_SLOP}")
                                                       Dim item As frmMain.T_GPX_LISTITEM = TryCast(it.Tag, frmMain.T_GPX_LISTITEM)
                                                       If item Is Nothing Then Throw New InvalidOperationException($"lvw.Items({r}).Tag is Nothing")
                                                       ' The value is stored on the Tag object as well as
                                                       ' in the cell text; CalcSlopeChartRows reads these
                                                       ' stored values back when a long chart calculation
                                                       ' is declined.
                                                       item.Slope = slopes(r)
                                                       Dim sSlope As String
                                                       ' NaN becomes an empty cell; other values use two
                                                       ' decimals with the invariant culture, so 4 becomes
                                                       ' "4.00" and -1.256 becomes "-1.26", with a '.'
                                                       ' separator under any locale.
                                                       If Double.IsNaN(slopes(r)) Then
                                                           sSlope = ""
                                                       Else
                                                           sSlope = slopes(r).ToString("F2", System.Globalization.CultureInfo.InvariantCulture)
                                                       End If
                                                       SetSubItemTextIfChanged(it, LVW_SLOP, sSlope)
                                                       cnt2 += 1
                                                       PROGRESS_UPDATEEX(cnt2, totalCnt, prgText, 5, False, tgt, False, 100)
                                                   Next
                                               End Sub)

        PROGRESS_END(prgText, False, tgt, False)

    End Sub

    ''' <summary>
    ''' The slope of row r is the elevation change from row r-1 divided by row r's Gap, times 100:
    ''' elevations 100 then 102 across a 50 m gap give 2/50*100 = 4. Row 0 is always 0.
    ''' </summary>
    Private Function CalcSlopeRawRows(rows As IList(Of frmMain.T_GPX_LISTITEM),
                           gapMeters As Double, Optional flgNoProgress As Boolean = False,
                           Optional tgt As String = "MAIN") As Double()
        '
        '１．スロープ算出
        '
        Dim cnt As Integer = rows.Count
        ' With cnt 0 the upper bound is -1, which gives a zero-length array that the next line
        ' returns.
        Dim slopes(cnt - 1) As Double
        If cnt = 0 Then Return slopes
        slopes(0) = 0
        Dim prgText = "Calculating Slope (Raw)"
        PROGRESS_BEGIN(prgText, False, tgt, flgNoProgress)
        For r = 1 To cnt - 1
            Dim prev = rows(r - 1)
            Dim curr = rows(r)
            If prev Is Nothing OrElse curr Is Nothing Then Throw New InvalidOperationException("rows contains Nothing")
            Dim currGap As Double = curr.Gap
            ' gapMeters of 0 or less disables rest detection. Example: with gapMeters 30 and a gap
            ' of 45, row r copies the previous slope, so the climb across that gap never enters
            ' any value.
            If gapMeters > 0 AndAlso currGap > gapMeters Then
                '休憩中として処理（前のスロープを引き継ぐ）
                slopes(r) = slopes(r - 1)
            Else
                If currGap > 0 Then
                    Dim h As Double = curr.Elevation - prev.Elevation
                    slopes(r) = h / currGap * 100.0
                Else
                    slopes(r) = slopes(r - 1) '距離情報がない場合は前と同じとする
                End If
            End If
            ' Progress counts rows as r+1 out of cnt.
            PROGRESS_UPDATEEX(r + 1, cnt, prgText, 5, False, tgt, flgNoProgress, 100)
        Next
        PROGRESS_END(prgText, False, tgt, flgNoProgress)

        Return slopes

    End Function


    '
    '平滑化
    '
    Private Function CalcSlopeSmoothRows(rows As IList(Of frmMain.T_GPX_LISTITEM), windowSize As Integer, gapMeters As Double, Optional flgNoProgress As Boolean = False, Optional tgt As String = "MAIN") As Double()

        Dim cnt As Integer = rows.Count
        Dim slopes(cnt - 1) As Double
        If cnt = 0 Then Return slopes
        If windowSize < 2 Then windowSize = 2
        ' Integer division makes the window span r-half to r+half, so windowSize 2 and 3 both
        ' average 3 points and 4 averages 5. Near the ends the window is clipped: with windowSize
        ' 5, row 0 averages rows 0 to 2.
        Dim half As Integer = windowSize \ 2

        ' The progress total covers both passes: the first reports 1 to cnt, the second cnt+1 to
        ' 2*cnt-1.
        Dim prgTotal As Integer = cnt * 2
        Dim prgText = "Calculating Slope (Smoothing)"
        '第1パス：標高の平滑化
        PROGRESS_BEGIN(prgText, False, tgt, flgNoProgress)
        Dim smoothElev(cnt - 1) As Double
        For r = 0 To cnt - 1
            If rows(r) Is Nothing Then Throw New InvalidOperationException("rows contains Nothing")
            Dim sum As Double = 0
            Dim n As Integer = 0
            Dim startIdx As Integer = Math.Max(0, r - half)
            Dim endIdx As Integer = Math.Min(cnt - 1, r + half)
            For k = startIdx To endIdx
                If rows(k) Is Nothing Then Throw New InvalidOperationException("rows contains Nothing")
                sum += rows(k).Elevation
                n += 1
            Next
            ' n is always at least 1, because row r lies inside its own window.
            smoothElev(r) = If(n > 0, sum / n, rows(r).Elevation)
            PROGRESS_UPDATEEX(r + 1, prgTotal, prgText, 5, False, tgt, flgNoProgress, 100)
        Next

        slopes(0) = 0
        PROGRESS_UPDATEEX(cnt, prgTotal, prgText, 5, False, tgt, flgNoProgress, 100)
        '第2パス：スロープ計算
        For r = 1 To cnt - 1
            Dim gap As Double = rows(r).Gap
            If gapMeters > 0 AndAlso gap > gapMeters Then
                slopes(r) = slopes(r - 1)
            Else
                If gap > 0 Then
                    Dim h = smoothElev(r) - smoothElev(r - 1)
                    slopes(r) = h / gap * 100.0
                Else
                    slopes(r) = slopes(r - 1) '距離情報がない場合は前と同じとする
                End If
            End If
            PROGRESS_UPDATEEX(cnt + r, prgTotal, prgText, 5, False, tgt, flgNoProgress, 100)
        Next

        PROGRESS_END(prgText, False, tgt, flgNoProgress)

        Return slopes

    End Function


    '
    '距離単位
    '
    Private Function CalcSlopeByDistanceRows(rows As IList(Of frmMain.T_GPX_LISTITEM), segmentMeters As Double, gapMeters As Double,
                                                Optional flgNoProgress As Boolean = False, Optional tgt As String = "MAIN") As Double()

        Dim cnt As Integer = rows.Count
        Dim slopes(cnt - 1) As Double
        If cnt = 0 Then Return slopes
        If segmentMeters <= 0 Then segmentMeters = 10

        Dim prgText = "Calculating Slope (Distance Average)"
        PROGRESS_BEGIN(prgText, False, tgt, flgNoProgress)
        '先頭行のスロープをゼロに初期化（求まらない行はゼロのまま）
        slopes(0) = 0

        Dim idx As Integer = 0
        ' Trace with segmentMeters 10 and gaps of 4, 4, 4 on rows 1 to 3, starting at idx 0: dist
        ' becomes 4, 8, then 12 and stops at j=3. The slope uses rows(3).Elevation over 12 m, rows
        ' 0 to 2 receive it, and the next run starts at row 3.
        While idx < cnt - 1
            If rows(idx) Is Nothing Then Throw New InvalidOperationException("rows contains Nothing")
            Dim startElev = rows(idx).Elevation
            Dim dist As Double = 0
            Dim j As Integer = idx + 1

            ' 指定距離に達するか休憩を検出するまで累積
            While j < cnt
                If rows(j) Is Nothing Then Throw New InvalidOperationException("rows contains Nothing")

                Dim g As Double = rows(j).Gap
                ' A rest gap is not added to dist, so the run ends on row j-1.
                If gapMeters > 0 AndAlso g > gapMeters Then
                    ' 休憩中の場合は累積を打ち切る
                    Exit While
                End If
                dist += g
                If dist >= segmentMeters Then
                    Exit While
                End If
                j += 1
            End While

            ' refIdx is the last row that receives this run's slope, and it is never below idx. If
            ' a rest gap sits right at idx+1, dist stays 0, the slope is 0, only row idx is set,
            ' and the next run starts at idx+1.
            Dim refIdx As Integer = Math.Max(j - 1, idx)
            ' The end elevation is taken from row j when the distance was reached, since that
            ' row's gap completed the run; otherwise it comes from refIdx, which is the row before
            ' a rest or the last row when the list ran out.
            Dim endElev = rows(If(dist >= segmentMeters, j, refIdx)).Elevation
            Dim slope As Double = 0
            If dist > 0 Then
                slope = (endElev - startElev) / dist * 100.0
            End If

            For k = idx To refIdx
                slopes(k) = slope
            Next

            ' The next run begins where this one ended, so a boundary row is both the end of one
            ' measurement and the start of the next. Taking the larger value against refIdx+1
            ' guarantees idx advances, and when the list runs out idx becomes cnt, which ends the
            ' loop.
            idx = Math.Max(j, refIdx + 1)
            PROGRESS_UPDATEEX(Math.Min(idx, cnt), cnt, prgText, 5, False, tgt, flgNoProgress, 100)
        End While

        PROGRESS_END(prgText, False, tgt, flgNoProgress)

        Return slopes

    End Function

    Private Function CalcSlopeSegmentRows(rows As IList(Of frmMain.T_GPX_LISTITEM),
                                          gapMeters As Double, Optional flgNoProgress As Boolean = False,
                                          Optional tgt As String = "MAIN") As Double()

        '距離単位（100m）のスロープ計算
        'セグメント内での高低差がでるまで距離の蓄積をおこない、蓄積中は前のスロープを引き継ぐ
        Dim cnt As Integer = rows.Count
        Dim slopes(cnt - 1) As Double
        If cnt = 0 Then Return slopes

        Dim prgText = "Calculating Slope (Segment Grade)"
        PROGRESS_BEGIN(prgText, False, tgt, flgNoProgress)

        Dim i As Integer = 0
        Dim lastSlope As Double = 0

        ' Each pass fills rows i to barrier and moves i forward by at least one row, so the loop
        ' always ends.
        While i < cnt
            If rows(i) Is Nothing Then Throw New InvalidOperationException("rows contains Nothing")

            ' 最終行は前のスロープを使用
            If i >= cnt - 1 Then
                slopes(i) = lastSlope
                Exit While
            End If

            Dim j = i + 1
            Dim dist As Double = 0
            Dim hasBreak = False
            Dim hasElevDiff As Boolean = False

            ' セグメントが確定するまで、距離を加算
            While j < cnt
                If rows(j) Is Nothing Then Throw New InvalidOperationException("rows contains Nothing")

                Dim g As Double = rows(j).Gap
                ' A rest gap steps j back so the segment ends on the row before the rest and is
                ' closed with hasBreak.
                If gapMeters > 0 AndAlso g > gapMeters Then
                    hasBreak = True
                    j -= 1
                    Exit While
                End If

                dist += g

                ' 100m到達時に、セグメント内でスロープを算出させる為の条件を判定
                If rows(j).Elevation <> rows(j - 1).Elevation Then
                    hasElevDiff = True
                End If

                ' セグメント内に高低差があれば、セグメントとする
                If dist >= SLOPE_GRADE_SEGMENT_MIN_DISTANCE_M AndAlso hasElevDiff Then
                    hasBreak = True
                    Exit While
                End If

                j += 1
            End While

            'Whileループでj=cnt時（最終行以降）→最終行に揃える
            If j >= cnt Then j = cnt - 1
            If j < i Then j = i

            '前のスロープを引き継ぎながらスロープ算出
            Dim slope As Double = lastSlope
            ' Distance is taken from the Distance difference when it is finite and positive,
            ' otherwise from the sum of gaps from i+1 to j. Example: Distance 1000 to 1120 with
            ' elevation 50 to 56 gives 6/120*100 = 5.
            If j > i Then
                Dim actualDistance As Double = rows(j).Distance - rows(i).Distance
                If Double.IsNaN(actualDistance) OrElse Double.IsInfinity(actualDistance) OrElse actualDistance <= 0 Then
                    actualDistance = GetGapDistanceSum(rows, i + 1, j)
                End If

                If actualDistance > 0 Then
                    slope = (rows(j).Elevation - rows(i).Elevation) / actualDistance * 100.0
                Else
                    ' A segment with no measurable distance gets 0, not the carried-over slope.
                    slope = 0
                End If
            End If

            '
            ' --- 値の反映と進行制御 ---
            '
            Dim barrier As Integer
            ' When the segment was closed and j is past i, row j is left out and becomes the start
            ' of the next segment (a shared endpoint). For example, closing at j=4 from i=0 fills
            ' rows 0 to 3 and the next segment starts at 4. At the end of the list or on an
            ' immediate rest, row j itself is filled and the next start is j+1.
            If hasBreak AndAlso j > i Then
                barrier = j - 1
            Else
                barrier = j
            End If

            For k = i To barrier
                slopes(k) = slope
            Next

            lastSlope = slope

            ' 次の開始インデックス
            If hasBreak AndAlso j > i Then
                i = j
            Else
                i = j + 1
            End If

            ' Math.Min keeps the progress value at or below cnt.
            PROGRESS_UPDATEEX(Math.Min(i, cnt), cnt, prgText, 5, False, tgt, flgNoProgress, 100)
        End While

        PROGRESS_END(prgText, False, tgt, flgNoProgress)

        Return slopes

    End Function

    ''' <summary>
    ''' The array starts as NaN, so early exits leave every row blank: a grade distance of 0 or
    ''' less, a last Distance that does not exceed the first, or fewer than two samples. Otherwise
    ''' it samples, smooths, then measures each row's grade against the smoothed curve.
    ''' </summary>
    Private Function CalcSlopeChartRows(rows As IList(Of frmMain.T_GPX_LISTITEM),
                                       distanceMeters As Double,
                                       Optional flgNoProgress As Boolean = False,
                                       Optional tgt As String = "MAIN") As Double()

        Dim cnt As Integer = rows.Count
        If cnt = 0 Then Return Array.Empty(Of Double)()
        Dim slopes(cnt - 1) As Double

        ' NaN で初期化
        For i As Integer = 0 To cnt - 1
            slopes(i) = Double.NaN
        Next
        If distanceMeters <= 0 Then Return slopes

        Dim firstDistanceM As Double = rows(0).Distance
        Dim lastDistanceM As Double = rows(cnt - 1).Distance

        ' Only the two ends are compared; for example, first and last Distance both 0 returns all
        ' NaN.
        If lastDistanceM <= firstDistanceM Then Return slopes

        '座標間隔、ここでは100に限定
        Dim chartSampleIntervalM As Double = SLOPE_CHART_SAMPLE_INTERVAL_M
        If chartSampleIntervalM <= 0 Then chartSampleIntervalM = SLOPE_CHART_SAMPLE_INTERVAL_M

        Dim chartSampleCount As Integer = GetSlopeChartSampleCountEstimate(firstDistanceM, lastDistanceM,
                                                                          chartSampleIntervalM)

        ' When declined, each row's stored Slope (the value AssignSlope_Render last wrote) is
        ' returned, so re-rendering reproduces the current values.
        If Not ConfirmSlopeChartCalculation(chartSampleCount) Then
            Dim r As Integer
            For r = 0 To cnt - 1
                slopes(r) = rows(r).Slope
            Next
            Return slopes
        End If

        Dim prgText = "Calculating Slope (Chart Grade)"
        PROGRESS_BEGIN(prgText, False, tgt, flgNoProgress)
        ' Progress here is a percentage: sampling covers 0 to 30, smoothing 30 to 85, and per-row
        ' grades 85 to 99.
        PROGRESS_UPDATEEX(0, 100, prgText, 5, False, tgt, flgNoProgress, 100)

        Dim sampleDistances As New List(Of Double)
        Dim sampleElevations As New List(Of Double)

        BuildSlopeChartSamples(rows, chartSampleIntervalM,
                               sampleDistances, sampleElevations,
                               prgText, flgNoProgress, tgt,
                               0, 30, chartSampleCount)

        If sampleDistances.Count < 2 Then
            PROGRESS_END(prgText, False, tgt, flgNoProgress)
            Return slopes
        End If

        ' 平滑化処理
        Dim smoothDistanceM As Double = SLOPE_CHART_GRADE_SMOOTH_WIDTH_M
        ' The elevation list is replaced by a new smoothed list while the distances stay as they
        ' are, so indices in the two lists still pair up.
        sampleElevations = SmoothSlopeChartElevations(sampleDistances, sampleElevations,
                                                      smoothDistanceM, prgText,
                                                      flgNoProgress, tgt, 30, 85)
        CM.DebOut($"[SLP][CHT][SMOOTH:ON][Width:{smoothDistanceM}]", CM.LVL_DEBUG)

        For i As Integer = 0 To cnt - 1
            ' Each row's grade is read from the smoothed sample curve at the row's Distance, not
            ' from the row's own elevation.
            slopes(i) = CalcSlopeChartGradeAtDistance(sampleDistances, sampleElevations,
                                                      rows(i).Distance, distanceMeters, firstDistanceM)
            PROGRESS_UPDATEEX(GetSlopeChartProgressPercent(85, 99, i + 1, cnt), 100, prgText, 5, False, tgt, flgNoProgress, 100)
        Next

        PROGRESS_END(prgText, False, tgt, flgNoProgress)

        Return slopes
    End Function

    ''' <summary>
    ''' Example: first 0, last 1050, interval 100 gives floor(10.5)+1 = 11. BuildSlopeChartSamples
    ''' then produces 12 samples, because it appends the 1050 end. The result is clamped to
    ''' Integer.MaxValue before CInt so that the conversion cannot overflow.
    ''' </summary>
    Private Function GetSlopeChartSampleCountEstimate(firstDistanceM As Double,
                                                      lastDistanceM As Double,
                                                      sampleIntervalM As Double) As Integer

        If sampleIntervalM <= 0 Then Return 1
        If lastDistanceM <= firstDistanceM Then Return 1

        Dim sampleCount As Double = Math.Floor((lastDistanceM - firstDistanceM) / sampleIntervalM) + 1
        If sampleCount < 1 Then Return 1
        If sampleCount > Integer.MaxValue Then Return Integer.MaxValue
        Return CInt(sampleCount)

    End Function

    ''' <summary>
    ''' Maps current out of total onto a sub-range of percent. Example: range 30 to 85 with 5 of 10
    ''' done gives 30 + floor(55*5/10) = 57. Bounds are clamped to 0..100, and a total of 0 or less
    ''' returns the end of the range.
    ''' </summary>
    Private Function GetSlopeChartProgressPercent(progressStartPercent As Integer,
                                                  progressEndPercent As Integer,
                                                  current As Integer,
                                                  total As Integer) As Integer

        If progressStartPercent < 0 Then progressStartPercent = 0
        If progressStartPercent > 100 Then progressStartPercent = 100
        If progressEndPercent < 0 Then progressEndPercent = 0
        If progressEndPercent > 100 Then progressEndPercent = 100
        If progressEndPercent < progressStartPercent Then progressEndPercent = progressStartPercent

        If total <= 0 Then Return progressEndPercent
        If current < 0 Then current = 0
        If current > total Then current = total

        Dim progressSpan As Integer = progressEndPercent - progressStartPercent
        Return progressStartPercent + CInt(Math.Floor(CDbl(progressSpan) * current / total))

    End Function

    ''' <summary>
    ''' Each sample becomes the mean of every sample whose distance lies within plus or minus half
    ''' the width, inclusive. Example: width 200 with samples every 100 makes the sample at 500
    ''' average those at 400, 500 and 600. Every sample scans the whole list, so the cost grows with
    ''' the square of the sample count.
    ''' </summary>
    Private Function SmoothSlopeChartElevations(sampleDistances As List(Of Double),
                                                sampleElevations As List(Of Double),
                                                smoothDistanceM As Double,
                                                prgText As String,
                                                flgNoProgress As Boolean,
                                                tgt As String,
                                                progressStartPercent As Integer,
                                                progressEndPercent As Integer) As List(Of Double)

        Dim smoothedElevations As New List(Of Double)(sampleElevations.Count)

        ' A width of 0 or less returns an unchanged copy and moves progress straight to the end of
        ' the range.
        If smoothDistanceM <= 0 Then
            smoothedElevations.AddRange(sampleElevations)
            PROGRESS_UPDATEEX(progressEndPercent, 100, prgText, 5, False, tgt, flgNoProgress, 100)
            Return smoothedElevations
        End If

        Dim halfWindow As Double = smoothDistanceM / 2.0

        For i As Integer = 0 To sampleElevations.Count - 1
            Dim windowStart As Double = sampleDistances(i) - halfWindow
            Dim windowEnd As Double = sampleDistances(i) + halfWindow
            Dim windowSum As Double = 0
            Dim windowCount As Integer = 0

            For j As Integer = 0 To sampleElevations.Count - 1
                If sampleDistances(j) >= windowStart AndAlso sampleDistances(j) <= windowEnd Then
                    windowSum += sampleElevations(j)
                    windowCount += 1
                End If
            Next

            ' For any finite distance the sample itself falls inside its own window, so
            ' windowCount is at least 1.
            If windowCount > 0 Then
                smoothedElevations.Add(windowSum / windowCount)
            Else
                smoothedElevations.Add(sampleElevations(i))
            End If

            PROGRESS_UPDATEEX(GetSlopeChartProgressPercent(progressStartPercent, progressEndPercent, i + 1, sampleElevations.Count),
                              100, prgText, 5, False, tgt, flgNoProgress, 100)
        Next

        Return smoothedElevations

    End Function

    ''' <summary>
    ''' Grade over the stretch ending at the current distance. Example: grade distance 200 and first
    ''' 0; at 500 the start is 300, and elevations of 40 and 50 give 10/200*100 = 5. At 150 the
    ''' start clamps to 0 and the divisor is 150. At the first row the result is 0.
    ''' </summary>
    Private Function CalcSlopeChartGradeAtDistance(sampleDistances As List(Of Double),
                                                   sampleElevations As List(Of Double),
                                                   currentDistanceM As Double,
                                                   gradeDistanceM As Double,
                                                   firstDistanceM As Double) As Double

        If sampleDistances Is Nothing Then Return Double.NaN
        If sampleElevations Is Nothing Then Return Double.NaN
        ' Mismatched or too-short sample lists give NaN, which renders as blank.
        If sampleDistances.Count <> sampleElevations.Count Then Return Double.NaN
        If sampleDistances.Count < 2 Then Return Double.NaN

        Dim startDistanceM As Double = currentDistanceM - gradeDistanceM
        If startDistanceM < firstDistanceM Then startDistanceM = firstDistanceM
        If currentDistanceM <= startDistanceM Then Return 0

        Dim startElevationM As Double = GetSlopeChartSampleElevationAtDistance(sampleDistances, sampleElevations, startDistanceM)
        Dim endElevationM As Double = GetSlopeChartSampleElevationAtDistance(sampleDistances, sampleElevations, currentDistanceM)
        Dim actualDistanceM As Double = currentDistanceM - startDistanceM
        If actualDistanceM <= 0 Then Return 0

        Return (endElevationM - startElevationM) / actualDistanceM * 100.0

    End Function

    ''' <summary>
    ''' Linear interpolation of elevation at a distance; the binary search assumes ascending sample
    ''' distances. Example: samples at 100 (elevation 10) and 200 (elevation 20) give 15 at a
    ''' distance of 150.
    ''' </summary>
    Private Function GetSlopeChartSampleElevationAtDistance(sampleDistances As List(Of Double),
                                                            sampleElevations As List(Of Double),
                                                            distanceM As Double) As Double

        If sampleDistances Is Nothing Then Return 0
        If sampleElevations Is Nothing Then Return 0
        If sampleDistances.Count <= 0 Then Return 0
        If sampleDistances.Count <> sampleElevations.Count Then Return 0

        ' Distances outside the sampled range clamp to the first or last elevation.
        If distanceM <= sampleDistances(0) Then Return sampleElevations(0)
        Dim lastIndex As Integer = sampleDistances.Count - 1
        If distanceM >= sampleDistances(lastIndex) Then Return sampleElevations(lastIndex)

        Dim binaryLower As Integer = 0
        Dim binaryUpper As Integer = lastIndex
        Do While binaryLower <= binaryUpper
            Dim middle As Integer = binaryLower + (binaryUpper - binaryLower) \ 2
            Dim sampleDistanceM As Double = sampleDistances(middle)

            If sampleDistanceM < distanceM Then
                binaryLower = middle + 1
            ElseIf sampleDistanceM > distanceM Then
                binaryUpper = middle - 1
            Else
                Return sampleElevations(middle)
            End If
        Loop

        ' When no exact match is found, binaryLower ends on the first sample beyond distanceM, so
        ' the target lies between prevIndex and nextIndex.
        Dim nextIndex As Integer = binaryLower
        Dim prevIndex As Integer = nextIndex - 1
        If prevIndex < 0 Then Return sampleElevations(nextIndex)
        If nextIndex > lastIndex Then Return sampleElevations(prevIndex)

        Dim startDistanceM As Double = sampleDistances(prevIndex)
        Dim endDistanceM As Double = sampleDistances(nextIndex)
        ' Two equal distances would divide by zero, so the earlier elevation is used.
        If endDistanceM <= startDistanceM Then Return sampleElevations(prevIndex)

        Dim ratio As Double = (distanceM - startDistanceM) / (endDistanceM - startDistanceM)
        Return sampleElevations(prevIndex) + (sampleElevations(nextIndex) - sampleElevations(prevIndex)) * ratio

    End Function

    ''' <summary>
    ''' Clears both lists, then adds a sample at the first Distance and every sampleIntervalM after
    ''' it up to the last Distance, with each elevation interpolated from the rows. If the steps
    ''' miss the end, the final Distance is appended as a last sample.
    ''' </summary>
    Private Sub BuildSlopeChartSamples(rows As IList(Of frmMain.T_GPX_LISTITEM),
                                       sampleIntervalM As Double,
                                       sampleDistances As List(Of Double),
                                       sampleElevations As List(Of Double),
                                       prgText As String,
                                       flgNoProgress As Boolean,
                                       tgt As String,
                                       progressStartPercent As Integer,
                                       progressEndPercent As Integer,
                                       progressTotal As Integer)

        If rows Is Nothing Then Return
        If sampleDistances Is Nothing Then Return
        If sampleElevations Is Nothing Then Return
        If rows.Count <= 0 Then Return
        If sampleIntervalM <= 0 Then Return

        sampleDistances.Clear()
        sampleElevations.Clear()

        Dim chartStartDistanceM As Double = rows(0).Distance
        Dim chartEndDistanceM As Double = rows(rows.Count - 1).Distance
        If chartEndDistanceM < chartStartDistanceM Then Return

        Dim chartSampleDistanceM As Double = chartStartDistanceM
        Do While chartSampleDistanceM <= chartEndDistanceM
            sampleDistances.Add(chartSampleDistanceM)
            sampleElevations.Add(GetSlopeChartElevationAtDistance(rows, chartSampleDistanceM))
            ' progressTotal is only an estimate; GetSlopeChartProgressPercent clamps the count, so
            ' overshooting it cannot push progress past the end of the range.
            PROGRESS_UPDATEEX(GetSlopeChartProgressPercent(progressStartPercent, progressEndPercent, sampleDistances.Count, progressTotal),
                              100, prgText, 5, False, tgt, flgNoProgress, 100)
            chartSampleDistanceM += sampleIntervalM
        Loop

        If sampleDistances.Count <= 0 OrElse sampleDistances(sampleDistances.Count - 1) < chartEndDistanceM Then
            sampleDistances.Add(chartEndDistanceM)
            sampleElevations.Add(GetSlopeChartElevationAtDistance(rows, chartEndDistanceM))
        End If

        PROGRESS_UPDATEEX(progressEndPercent, 100, prgText, 5, False, tgt, flgNoProgress, 100)

    End Sub

    ''' <summary>
    ''' Least-squares slope of elevation against distance, with x measured from startDistanceM,
    ''' through the start point, the samples strictly between start and end, and the end point.
    ''' Example: the points (0,0) and (100,5) give (2*500-100*5)/(2*10000-100^2) = 0.05, which
    ''' returns 5.
    ''' </summary>
    Private Function CalcSlopeChartRegressionPercent(sampleDistances As List(Of Double),
                                                      sampleElevations As List(Of Double),
                                                      startDistanceM As Double,
                                                      endDistanceM As Double,
                                                      startElevationM As Double,
                                                      endElevationM As Double) As Double

        If sampleDistances Is Nothing Then Return Double.NaN
        If sampleElevations Is Nothing Then Return Double.NaN
        If sampleDistances.Count <> sampleElevations.Count Then Return Double.NaN
        If sampleDistances.Count < 2 Then Return Double.NaN
        If endDistanceM <= startDistanceM Then Return Double.NaN

        Dim count As Integer = 0
        Dim sumX As Double = 0
        Dim sumY As Double = 0
        Dim sumXX As Double = 0
        Dim sumXY As Double = 0

        ' The start and end points are added explicitly, because the sample grid need not contain
        ' them.
        AddSlopeChartRegressionSample(0, startElevationM, count, sumX, sumY, sumXX, sumXY)

        ' The search finds the first sample beyond the start, so a sample lying exactly at the
        ' start is not counted twice.
        Dim firstSampleIndex As Integer = FindFirstGreaterSlopeChartSample(sampleDistances, startDistanceM)
        For i As Integer = firstSampleIndex To sampleDistances.Count - 1
            If sampleDistances(i) >= endDistanceM Then Exit For
            AddSlopeChartRegressionSample(sampleDistances(i) - startDistanceM, sampleElevations(i),
                                          count, sumX, sumY, sumXX, sumXY)
        Next

        AddSlopeChartRegressionSample(endDistanceM - startDistanceM, endElevationM, count, sumX, sumY, sumXX, sumXY)

        ' Pairs with NaN are skipped when added, which can leave fewer than two points.
        If count < 2 Then Return Double.NaN

        Dim denominator As Double = count * sumXX - sumX * sumX
        ' The denominator is zero when every x is equal, and then no slope exists.
        If Math.Abs(denominator) <= Double.Epsilon Then Return Double.NaN

        Return (count * sumXY - sumX * sumY) / denominator * 100.0

    End Function

    ''' <summary>
    ''' Accumulates the running sums through ByRef arguments; NaN points are dropped without being
    ''' counted, so count reflects only valid pairs.
    ''' </summary>
    Private Sub AddSlopeChartRegressionSample(x As Double,
                                              y As Double,
                                              ByRef count As Integer,
                                              ByRef sumX As Double,
                                              ByRef sumY As Double,
                                              ByRef sumXX As Double,
                                              ByRef sumXY As Double)

        If Double.IsNaN(x) Then Return
        If Double.IsNaN(y) Then Return

        count += 1
        sumX += x
        sumY += y
        sumXX += x * x
        sumXY += x * y

    End Sub

    ''' <summary>
    ''' Upper-bound search: returns the first index whose distance is greater than distanceM. With
    ''' [0,100,200], 100 gives 2, 250 gives 3 (the Count) and -5 gives 0.
    ''' </summary>
    Private Function FindFirstGreaterSlopeChartSample(sampleDistances As List(Of Double),
                                                      distanceM As Double) As Integer

        If sampleDistances Is Nothing Then Return 0

        Dim lower As Integer = 0
        Dim upper As Integer = sampleDistances.Count
        Do While lower < upper
            Dim middle As Integer = lower + (upper - lower) \ 2
            If sampleDistances(middle) <= distanceM Then
                lower = middle + 1
            Else
                upper = middle
            End If
        Loop
        Return lower

    End Function

    ''' <summary>
    ''' The same interpolation as GetSlopeChartSampleElevationAtDistance, but over the rows'
    ''' Distance and Elevation; it needs Distance to ascend for the binary search.
    ''' </summary>
    Private Function GetSlopeChartElevationAtDistance(rows As IList(Of frmMain.T_GPX_LISTITEM),
                                                      distanceM As Double) As Double

        If rows Is Nothing Then Return 0
        If rows.Count <= 0 Then Return 0

        If distanceM <= rows(0).Distance Then Return rows(0).Elevation
        Dim lastIndex As Integer = rows.Count - 1
        If distanceM >= rows(lastIndex).Distance Then Return rows(lastIndex).Elevation

        Dim binaryLower As Integer = 0
        Dim binaryUpper As Integer = lastIndex
        Do While binaryLower <= binaryUpper
            Dim middle As Integer = binaryLower + (binaryUpper - binaryLower) \ 2
            Dim rowDistanceM As Double = rows(middle).Distance

            If rowDistanceM < distanceM Then
                binaryLower = middle + 1
            ElseIf rowDistanceM > distanceM Then
                binaryUpper = middle - 1
            Else
                Return rows(middle).Elevation
            End If
        Loop

        Dim nextIndex As Integer = binaryLower
        Dim prevIndex As Integer = nextIndex - 1
        If prevIndex < 0 Then Return rows(nextIndex).Elevation
        If nextIndex > lastIndex Then Return rows(prevIndex).Elevation

        Dim startDistanceM As Double = rows(prevIndex).Distance
        Dim endDistanceM As Double = rows(nextIndex).Distance
        If endDistanceM <= startDistanceM Then Return rows(prevIndex).Elevation

        Dim ratio As Double = (distanceM - startDistanceM) / (endDistanceM - startDistanceM)
        Return rows(prevIndex).Elevation + (rows(nextIndex).Elevation - rows(prevIndex).Elevation) * ratio

    End Function

    ''' <summary>
    ''' Inclusive range; indices outside the list are skipped silently. CalcSlopeSegmentRows passes
    ''' i+1 to j, so the gaps leading into rows i+1 through j are summed.
    ''' </summary>
    Private Function GetGapDistanceSum(rows As IList(Of frmMain.T_GPX_LISTITEM), startIndex As Integer, endIndex As Integer) As Double

        Dim sum As Double = 0
        For i = startIndex To endIndex
            If i < 0 OrElse i >= rows.Count Then Continue For

            If rows(i) Is Nothing Then Throw New InvalidOperationException("rows contains Nothing")
            sum += rows(i).Gap
        Next
        Return sum

    End Function


    ''' <summary>
    ''' Uses an ordinal, case-sensitive comparison and assigns the text only when it differs, so
    ''' unchanged cells cause no ListView update.
    ''' </summary>
    Public Sub SetSubItemTextIfChanged(it As ListViewItem, col As Integer, newText As String)

        If it Is Nothing Then Throw New ArgumentNullException(NameOf(it))
        If col < 0 Then Throw New ArgumentOutOfRangeException(NameOf(col))
        If it.SubItems.Count <= col Then Throw New InvalidOperationException("SubItems不足")

        If Not String.Equals(it.SubItems(col).Text, newText, StringComparison.Ordinal) Then
            it.SubItems(col).Text = newText
        End If

    End Sub

End Module
