' Checks that each row of a GPX ListView shows exactly the text its T_GPX_LISTITEM tag would
' produce, and counts matching and mismatching rows. CheckLvwGpxAgainstTag first stores the
' display time zone in the shared _dispTZ field. It then calls CompareItemWithTag for each row,
' which stops at the first column that differs. For each failed row it calls DumpMismatch, which
' builds the same expected strings again and writes every differing column to the Debug output.
' The two methods must format each column in the same way, so changing one column's format means
' changing it in both.
Imports System.Globalization

Module LvwTagChecker

    '----過去履歴を表示する場合のタイムゾーン----
    Private _dispTZ As TimeZoneInfo = TimeZoneInfo.Local

    ''' <summary>
    ''' Tally for one run; after a non-empty run TotalCount equals OkCount plus NgCount.
    ''' </summary>
    Public Structure T_LVW_TAG_CHECK_RESULT
        Dim TotalCount As Integer
        Dim OkCount As Integer
        Dim NgCount As Integer
    End Structure

    ''' <summary>
    ''' Iterate through the ListView and compare each item's cell values
    ''' against the value generated from its Tag (T_GPX_LISTITEM).
    ''' Any mismatch is written to the Debug window.
    ''' </summary>
    ''' <param name="lv">target ListView</param>
    ''' <param name="myTimeZone">TZ used to convert TimeUtc -> ZULU column</param>
    Public Function CheckLvwGpxAgainstTag(ByVal lv As ListView,
                                          ByVal myTimeZone As TimeZoneInfo) As T_LVW_TAG_CHECK_RESULT
        Dim result As New T_LVW_TAG_CHECK_RESULT()
        ' A null or empty ListView returns all zeros and leaves _dispTZ unchanged.
        If (lv Is Nothing) OrElse (lv.Items.Count = 0) Then Return result

        ' This is set before the loop because the comparison and the dump take the zone from this
        ' field, not from a parameter.
        _dispTZ = If(myTimeZone Is Nothing,
                     TimeZoneInfo.Local,
                     myTimeZone)

        For Each it As ListViewItem In lv.Items
            result.TotalCount += 1
            If (CompareItemWithTag(it) = True) Then
                result.OkCount += 1

            Else
                result.NgCount += 1
                ' A row whose tag is missing or is not a T_GPX_LISTITEM counts as NG here, but
                ' DumpMismatch returns for it without printing anything.
                Call DumpMismatch(it)
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Returns False at the first column whose displayed text differs from the text built from the
    ''' tag; a row without a usable tag also gives False.
    ''' </summary>
    Private Function CompareItemWithTag(ByVal it As ListViewItem) As Boolean
        If (it Is Nothing) Then Return False
        If (it.Tag Is Nothing) Then Return False

        Dim gli As frmMain.T_GPX_LISTITEM = TryCast(it.Tag, frmMain.T_GPX_LISTITEM)
        If (gli Is Nothing) Then Return False

        ' SpecifyKind marks the stored value as UTC whatever its Kind, so ConvertTimeFromUtc
        ' accepts it; e.g. 12:00:00 UTC in a UTC+9 zone is expected as 21:00:00.000.
        Dim expectedZulu As DateTime =
            TimeZoneInfo.ConvertTimeFromUtc(
                DateTime.SpecifyKind(gli.TimeUtc, DateTimeKind.Utc),
                _dispTZ)

        '-- Compare (cell values from the ListView vs. values generated from Tag) --
        If (StrEq(SafeCell(it, LVW_TIME), expectedZulu.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)) = False) Then Return False
        ' Latitude and longitude are compared at ten decimals and the other measures at two, all
        ' with invariant culture, so 35.5 must appear as "35.5000000000".
        If (StrEq(SafeCell(it, LVW_LATI), gli.Latitude.ToString("F10", CultureInfo.InvariantCulture)) = False) Then Return False
        If (StrEq(SafeCell(it, LVW_LONG), gli.Longitude.ToString("F10", CultureInfo.InvariantCulture)) = False) Then Return False
        If (StrEq(SafeCell(it, LVW_ELEV), gli.Elevation.ToString("F2", CultureInfo.InvariantCulture)) = False) Then Return False
        If (StrEq(SafeCell(it, LVW_SPED), gli.Speed.ToString("F2", CultureInfo.InvariantCulture)) = False) Then Return False
        If (StrEq(SafeCell(it, LVW_DIST), gli.Distance.ToString("F2", CultureInfo.InvariantCulture)) = False) Then Return False
        If (StrEq(SafeCell(it, LVW_DGAP), gli.Gap.ToString("F2", CultureInfo.InvariantCulture)) = False) Then Return False
        ' A blank slope cell is accepted; a slope cell with text must equal the slope at two
        ' decimals.
        If (StrEqOrSlopeBlank(SafeCell(it, LVW_SLOP), gli.Slope.ToString("F2", CultureInfo.InvariantCulture)) = False) Then Return False
        If (StrEq(SafeCell(it, LVW_HEAD), NullToEmpty(gli.Heading)) = False) Then Return False
        ' An HR of zero or less is expected as an empty cell; cadence, power and air temperature
        ' are expected empty when they are NaN.
        If (StrEq(SafeCell(it, LVW_HR), If(gli.HR > 0,
                                       gli.HR.ToString(CultureInfo.InvariantCulture),
                                       String.Empty)) = False) Then Return False
        If (StrEq(SafeCell(it, LVW_CAD), If(Double.IsNaN(gli.Cadence),
                                       String.Empty,
                                       gli.Cadence.ToString("F2", CultureInfo.InvariantCulture))) = False) Then Return False
        If (StrEq(SafeCell(it, LVW_PWR), If(Double.IsNaN(gli.Power),
                                       String.Empty,
                                       gli.Power.ToString("F2", CultureInfo.InvariantCulture))) = False) Then Return False
        If (StrEq(SafeCell(it, LVW_ATMP), If(Double.IsNaN(gli.AirTemp),
                                       String.Empty,
                                       gli.AirTemp.ToString("F2", CultureInfo.InvariantCulture))) = False) Then Return False
        If (StrEq(SafeCell(it, LVW_LABL), NullToEmpty(gli.Label)) = False) Then Return False
        If (StrEq(SafeCell(it, LVW_DESC), NullToEmpty(gli.Description)) = False) Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Returns "" for a null row, a negative column or a missing subitem, so a short row matches
    ''' wherever the expected text is empty.
    ''' </summary>
    Private Function SafeCell(ByVal it As ListViewItem, ByVal col As Integer) As String
        If (it Is Nothing) Then Return String.Empty
        If (col < 0) Then Return String.Empty
        If (it.SubItems.Count <= col) Then Return String.Empty

        Dim s As String = it.SubItems(col).Text
        If (s Is Nothing) Then Return String.Empty
        Return s
    End Function

    ''' <summary>
    ''' Both sides arrive non-null, from SafeCell on one side and from NullToEmpty or ToString on
    ''' the other.
    ''' </summary>
    Private Function StrEq(ByVal disp As String, ByVal expect As String) As Boolean
        Return (disp = expect)
    End Function

    Private Function StrEqOrSlopeBlank(ByVal disp As String, ByVal expect As String) As Boolean
        If (disp = String.Empty) Then Return True
        Return (disp = expect)
    End Function

    Private Function NullToEmpty(ByVal s As String) As String
        If (s Is Nothing) Then Return String.Empty
        Return s
    End Function

    ''' <summary>
    ''' Repeats CompareItemWithTag's checks without stopping early, so every differing column of a
    ''' failed row is reported; the row number is taken from the LVW_NO cell.
    ''' </summary>
    Private Sub DumpMismatch(ByVal it As ListViewItem)
        If (it Is Nothing) Then Exit Sub
        If (it.Tag Is Nothing) Then Exit Sub
        Dim gli As frmMain.T_GPX_LISTITEM = TryCast(it.Tag, frmMain.T_GPX_LISTITEM)
        If (gli Is Nothing) Then Exit Sub

        Dim rowNo As String = SafeCell(it, LVW_NO)
        Dim expectedZulu As String = TimeZoneInfo.ConvertTimeFromUtc(
            DateTime.SpecifyKind(gli.TimeUtc, DateTimeKind.Utc), _dispTZ).ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)

        ' ZULU and SLOP are printed here with the same message layout as DumpCol; SLOP is skipped
        ' when its cell is blank, as in StrEqOrSlopeBlank.
        If (SafeCell(it, LVW_TIME) <> expectedZulu) Then
            Debug.WriteLine(vbCrLf & String.Format("[LVWCHECK][ROW:{0}][{1}]" & vbCrLf & "disp   = ""{2}""" & vbCrLf & "expect = ""{3}""",
                            rowNo, "ZULU", SafeCell(it, LVW_TIME), expectedZulu))
        End If
        Call DumpCol(rowNo, "LATI", SafeCell(it, LVW_LATI), gli.Latitude.ToString("F10", CultureInfo.InvariantCulture))
        Call DumpCol(rowNo, "LONG", SafeCell(it, LVW_LONG), gli.Longitude.ToString("F10", CultureInfo.InvariantCulture))
        Call DumpCol(rowNo, "ELEV", SafeCell(it, LVW_ELEV), gli.Elevation.ToString("F2", CultureInfo.InvariantCulture))
        Call DumpCol(rowNo, "SPED", SafeCell(it, LVW_SPED), gli.Speed.ToString("F2", CultureInfo.InvariantCulture))
        Call DumpCol(rowNo, "DIST", SafeCell(it, LVW_DIST), gli.Distance.ToString("F2", CultureInfo.InvariantCulture))
        Call DumpCol(rowNo, "DGAP", SafeCell(it, LVW_DGAP), gli.Gap.ToString("F2", CultureInfo.InvariantCulture))

        Dim sSlp As String = SafeCell(it, LVW_SLOP)
        Dim expectedSlope As String = gli.Slope.ToString("F2", CultureInfo.InvariantCulture)
        If (sSlp <> String.Empty) Then
            If (sSlp <> expectedSlope) Then
                Debug.WriteLine(vbCrLf & String.Format("[LVWCHECK][ROW:{0}][{1}]" & vbCrLf & "disp   = ""{2}""" & vbCrLf & "expect = ""{3}""",
                                rowNo, "SLOP", sSlp, expectedSlope))
            End If
        Else
            ' 表示側空欄は許容 -> 何もしない
        End If

        Call DumpCol(rowNo, "HEAD", SafeCell(it, LVW_HEAD), NullToEmpty(gli.Heading))
        Call DumpCol(rowNo, "HR", SafeCell(it, LVW_HR),
                     If(gli.HR > 0, gli.HR.ToString(CultureInfo.InvariantCulture), String.Empty))
        Call DumpCol(rowNo, "CAD", SafeCell(it, LVW_CAD),
                     If(Double.IsNaN(gli.Cadence), String.Empty, gli.Cadence.ToString("F2", CultureInfo.InvariantCulture)))
        Call DumpCol(rowNo, "PWR", SafeCell(it, LVW_PWR),
                     If(Double.IsNaN(gli.Power), String.Empty, gli.Power.ToString("F2", CultureInfo.InvariantCulture)))
        Call DumpCol(rowNo, "ATMP", SafeCell(it, LVW_ATMP),
                     If(Double.IsNaN(gli.AirTemp), String.Empty, gli.AirTemp.ToString("F2", CultureInfo.InvariantCulture)))
        Call DumpCol(rowNo, "LABL", SafeCell(it, LVW_LABL), NullToEmpty(gli.Label))
        Call DumpCol(rowNo, "DESC", SafeCell(it, LVW_DESC), NullToEmpty(gli.Description))
    End Sub

    ''' <summary>
    ''' Prints nothing when the two texts are equal; otherwise it writes a blank line, a header such
    ''' as "[LVWCHECK][ROW:3][LATI]", then the disp and expect lines with the values in quotes.
    ''' </summary>
    Private Sub DumpCol(ByVal rowNo As String,
                        ByVal colName As String,
                        ByVal disp As String,
                        ByVal expect As String)
        If (disp = expect) Then Return
        Debug.WriteLine(vbCrLf & String.Format("[LVWCHECK][ROW:{0}][{1}]" & vbCrLf & "disp   = ""{2}""" & vbCrLf & "expect = ""{3}""",
                        rowNo, colName, disp, expect))
    End Sub

End Module
