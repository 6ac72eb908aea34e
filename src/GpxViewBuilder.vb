''' <summary>
''' Builds the rows shown in the view from source rows, either as plain copies or with evenly spaced
''' synthetic points added between each consecutive pair. BuildViewRows chooses the path.
''' BuildDividedRows walks the pairs, BuildSegmentRows makes the in-between points, and
''' AddIfNotDuplicate drops a row whose time and position match the last row added. Every output row
''' is a new object made via CloneRow or built fresh, so the input rows are only read. Both paths
''' report progress through ProgressHub under the same task name.
''' </summary>
Public Module GpxViewBuilder

    Public Sub ClearViewInterpolation(ByVal mainForm As frmMain)
        If mainForm Is Nothing Then Return
        mainForm.ViewInterpEnabled = False
        ' A factor of 1 is the value NormalizeMultiply treats as no subdivision.
        mainForm.ViewInterpMultiply = 1
    End Sub

    Public Function BuildViewRows(ByVal rows As System.Collections.Generic.IList(Of frmMain.T_GPX_LISTITEM),
                                  ByVal enableInterpolation As Boolean,
                                  ByVal multiply As Integer) As System.Collections.Generic.List(Of frmMain.T_GPX_LISTITEM)
        ' A Nothing input gives an empty list rather than Nothing, so callers can always enumerate
        ' the result.
        If rows Is Nothing Then Return New System.Collections.Generic.List(Of frmMain.T_GPX_LISTITEM)
        If Not enableInterpolation Then Return CloneRows(rows)
        ' The factor is not checked here; BuildDividedRows normalizes it.
        Return BuildDividedRows(rows, multiply)
    End Function

    Private Function BuildDividedRows(ByVal rows As System.Collections.Generic.IList(Of frmMain.T_GPX_LISTITEM),
                                      ByVal multiply As Integer) As System.Collections.Generic.List(Of frmMain.T_GPX_LISTITEM)
        Dim ret As New System.Collections.Generic.List(Of frmMain.T_GPX_LISTITEM)
        Dim i As Integer
        Dim processed As Integer
        Dim totalSegments As Integer
        Dim taskName As String

        CM.DebOut(String.Format("[ILP][BLD][STA][Rows:{0}][Mul:{1}]", If(rows Is Nothing, -1, rows.Count), multiply), CM.LVL_DEBUG)
        If rows Is Nothing OrElse rows.Count = 0 Then Return ret
        ' A single row cannot form a pair, so it is only copied, with no progress reporting.
        If rows.Count = 1 Then
            ret.Add(CloneMeasuredRow(rows(0)))
            Return ret
        End If

        ' Any value other than 1, 2, 4, 8 or 16 becomes 1. For example, 3 becomes 1 and yields
        ' only copies of the measured rows.
        multiply = NormalizeMultiply(multiply)
        processed = 0
        ' One progress step is counted per pair, so 5 rows give 4 steps.
        totalSegments = rows.Count - 1
        If totalSegments <= 0 Then totalSegments = 1
        taskName = "Generating Interpolated Points"
        ProgressHub.PROGRESS_BEGIN(taskName, False, "MAIN", False)
        Try
            For i = 0 To rows.Count - 2

                Dim oA As frmMain.T_GPX_LISTITEM = rows(i)
                Dim oB As frmMain.T_GPX_LISTITEM = rows(i + 1)
                ' A pair containing Nothing adds no rows but still advances the progress count.
                If oA IsNot Nothing AndAlso oB IsNot Nothing Then

                    ' The first row is added only for pair 0. After that, each measured row enters
                    ' as the B of its pair, so it appears once.
                    If i = 0 Then AddIfNotDuplicate(ret, CloneMeasuredRow(oA))

                    If multiply <= 1 Then
                        AddIfNotDuplicate(ret, CloneMeasuredRow(oB))
                    ElseIf oA.TimeUtc = Date.MinValue OrElse oB.TimeUtc = Date.MinValue OrElse oB.TimeUtc <= oA.TimeUtc Then
                        AddIfNotDuplicate(ret, CloneMeasuredRow(oB))
                    Else
                        Dim seg As System.Collections.Generic.List(Of frmMain.T_GPX_LISTITEM) = BuildSegmentRows(oA, oB, multiply)

                        For k As Integer = 0 To seg.Count - 1
                            AddIfNotDuplicate(ret, seg(k))
                        Next

                        AddIfNotDuplicate(ret, CloneMeasuredRow(oB))
                    End If
                End If
                processed += 1
                ProgressHub.PROGRESS_UPDATEEX(processed, totalSegments, taskName, 5, False, "MAIN", False, 100)
            Next
        Finally
            ' Finally makes sure the progress task is ended even when building throws.
            ProgressHub.PROGRESS_END(taskName, False, "MAIN", False)
        End Try

        CM.DebOut(String.Format("[ILP][BLD][End][Rows:{0}]", ret.Count), CM.LVL_DEBUG)
        Return ret
    End Function

    Private Function NormalizeMultiply(ByVal multiply As Integer) As Integer
        Select Case multiply
            Case 1, 2, 4, 8, 16
                Return multiply
            Case Else
                Return 1
        End Select
    End Function

    Private Function BuildSegmentRows(ByVal a As frmMain.T_GPX_LISTITEM,
                                      ByVal b As frmMain.T_GPX_LISTITEM,
                                      ByVal segCount As Integer) As System.Collections.Generic.List(Of frmMain.T_GPX_LISTITEM)
        Dim ret As New System.Collections.Generic.List(Of frmMain.T_GPX_LISTITEM)
        Dim i As Integer

        CM.DebOut(String.Format("[ILP][BLD][SEG][STA][SegCount:{0}][A:{1:yyyy-MM-dd HH:mm:ss.fffffff}][B:{2:yyyy-MM-dd HH:mm:ss.fffffff}][ASpd:{3:F6}][BSpd:{4:F6}]", segCount, a.TimeUtc, b.TimeUtc, a.Speed, b.Speed), CM.LVL_DEBUG)
        ' These guards repeat the caller's checks, so the function returns an empty list for
        ' unusable input on its own.
        If segCount <= 1 Then Return ret

        If a.TimeUtc = Date.MinValue OrElse b.TimeUtc = Date.MinValue Then Return ret
        If b.TimeUtc <= a.TimeUtc Then Return ret

        Dim spanTicks As Long = b.TimeUtc.Ticks - a.TimeUtc.Ticks

        ' Only the interior fractions are produced. With segCount 4 and a 60-second span, t is
        ' 0.25, 0.5 and 0.75, giving rows at +15s, +30s and +45s; A and B themselves come from the
        ' caller.
        For i = 1 To segCount - 1
            Dim t As Double = CDbl(i) / CDbl(segCount)
            Dim tick As Long = CLng(spanTicks * t)
            ' The tick offset is truncated by CLng, and the new time keeps A's DateTimeKind.
            Dim tm As New Date(a.TimeUtc.Ticks + tick, a.TimeUtc.Kind)
            Dim spd As Double = Double.NaN
            ' Speed is blended only when both ends are known; otherwise it stays NaN.
            If Not Double.IsNaN(a.Speed) AndAlso Not Double.IsNaN(b.Speed) Then
                spd = a.Speed + (b.Speed - a.Speed) * t
            End If
            Dim one As New frmMain.T_GPX_LISTITEM

            one.TimeUtc = tm
            ' Each coordinate is blended linearly in raw degrees, with the same t used as for
            ' time.
            one.Latitude = a.Latitude + (b.Latitude - a.Latitude) * t
            one.Longitude = a.Longitude + (b.Longitude - a.Longitude) * t
            one.Elevation = a.Elevation + (b.Elevation - a.Elevation) * t
            one.Speed = spd
            ' The remaining measurements are not interpolated. They are set to NaN, empty strings
            ' or 0.
            one.Distance = Double.NaN
            one.Gap = Double.NaN
            one.Slope = Double.NaN
            one.Heading = ""
            one.HeadingDeg = Double.NaN
            one.HR = 0
            one.Cadence = Double.NaN
            one.Power = Double.NaN
            one.AirTemp = Double.NaN
            one.RawSpeed = Double.NaN
            one.RawCourse = Double.NaN
            one.Label = ""
            one.Description = ""
            one.MatchId = 0
            ' This marks the row as synthetic, whereas measured copies are forced to False.
            one.IsInterpolated = True
            ret.Add(one)
        Next

        CM.DebOut(String.Format("[ILP][BLD][SEG][END][Rows:{0}][SpanTicks:{1}]", ret.Count, spanTicks), CM.LVL_DEBUG)
        Return ret
    End Function

    Private Function CloneMeasuredRow(ByVal src As frmMain.T_GPX_LISTITEM) As frmMain.T_GPX_LISTITEM
        Dim ret As frmMain.T_GPX_LISTITEM = CloneRow(src)

        ' The flag is reset even if the source was itself interpolated, so rebuilding from built
        ' output does not carry old flags forward.
        ret.IsInterpolated = False

        Return ret
    End Function

    Private Function CloneRows(ByVal rows As System.Collections.Generic.IList(Of frmMain.T_GPX_LISTITEM)) As System.Collections.Generic.List(Of frmMain.T_GPX_LISTITEM)
        Dim ret As New System.Collections.Generic.List(Of frmMain.T_GPX_LISTITEM)
        Dim i As Integer

        If rows Is Nothing Then Return ret

        Dim taskName As String = "Generating Interpolated Points"
        ProgressHub.PROGRESS_BEGIN(taskName, False, "MAIN", False)

        For i = 0 To rows.Count - 1
            Dim src As frmMain.T_GPX_LISTITEM = rows(i)
            If src IsNot Nothing Then
                Dim dst As frmMain.T_GPX_LISTITEM = CloneRow(src)
                dst.IsInterpolated = False
                ret.Add(dst)
                ' Progress is reported by index only for non-null rows, against a total of Count -
                ' 1.
                ProgressHub.PROGRESS_UPDATEEX(i, rows.Count - 1, taskName, 5, False, "MAIN", False, 100)
            End If
        Next

        ProgressHub.PROGRESS_END(taskName, False, "MAIN", False)
        Return ret
    End Function

    Private Sub AddIfNotDuplicate(ByVal ret As System.Collections.Generic.List(Of frmMain.T_GPX_LISTITEM),
                                  ByVal row As frmMain.T_GPX_LISTITEM)
        If ret Is Nothing OrElse row Is Nothing Then Return
        If ret.Count = 0 Then
            ret.Add(row)
            Return
        End If

        ' Only the last added row is compared, so duplicates that are not adjacent are kept.
        Dim prev As frmMain.T_GPX_LISTITEM = ret(ret.Count - 1)
        If prev Is Nothing Then
            ret.Add(row)
            Return
        End If

        ' A row is dropped only when time, latitude and longitude are all exactly equal; other
        ' fields are ignored.
        If prev.TimeUtc <> row.TimeUtc OrElse prev.Latitude <> row.Latitude OrElse prev.Longitude <> row.Longitude Then
            ret.Add(row)
        End If
    End Sub

    Private Function CloneRow(ByVal src As frmMain.T_GPX_LISTITEM) As frmMain.T_GPX_LISTITEM
        ' This is a field-by-field copy, and src must not be Nothing because its fields are read
        ' without a check.
        Dim ret As New frmMain.T_GPX_LISTITEM

        ret.TimeUtc = src.TimeUtc
        ret.Latitude = src.Latitude
        ret.Longitude = src.Longitude
        ret.Elevation = src.Elevation
        ret.Speed = src.Speed
        ret.Distance = src.Distance
        ret.Gap = src.Gap
        ret.Slope = src.Slope
        ret.Heading = src.Heading
        ret.HeadingDeg = src.HeadingDeg
        ret.HR = src.HR
        ret.Cadence = src.Cadence
        ret.Power = src.Power
        ret.AirTemp = src.AirTemp
        ret.RawSpeed = src.RawSpeed
        ret.RawCourse = src.RawCourse
        ret.Label = src.Label
        ret.Description = src.Description
        ret.MatchId = src.MatchId
        ret.IsInterpolated = src.IsInterpolated

        Return ret
    End Function

End Module
