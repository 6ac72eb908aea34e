' Fills and maintains a WinForms ListView of GPX track points, one row per frmMain.T_GPX_LISTITEM
' kept in the row's Tag. RegisterGpxListItems is the entry point and picks a placement by mode. It
' either inserts freshly built rows through InsertBlockWithCreateItem and CreateItem, or updates
' existing rows in place through OverwriteItemsByNoWithTag, which finds them by the text of the No
' column. The visible text of rows built or filled here comes from ApplyToSubItems, which also
' syncs the interpolation check mark keyed by the row's Name. Rows inserted here get an empty No;
' RenumberNoColumn writes 1-based sequence numbers, and RedrawTimesForTimeZone re-derives the time
' column from the Tag for a new zone.
Option Strict On
Option Explicit On

Imports System.Globalization


Module GpxListViewRegister

    'Register Mode
    Public Const REGMODE_APPEND As Integer = 0      'lvw に追加
    Public Const REGMODE_OVERWRITE As Integer = 1   'No に基づき上書き
    Public Const REGMODE_INSERT_AFTER As Integer = 2    'selectした項目の後に追加
    ''' <summary>
    ''' Also clears every check mark together with the rows before inserting from row 0.
    ''' </summary>
    Public Const REGMODE_TOP_NEW As Integer = 3     'lvw をクリアしていちばん上から追加　All Clear後のInsertに使用

    'Overwrite/TRIM
    Public Const OVERWRITE_TRIM_YES As Boolean = True  'OverWrite Mode時でNo外の重複要素を削除
    Public Const OVERWRITE_TRIM_NO As Boolean = False

    ''' <summary>
    ''' Passed as the row number to CreateItem, it leaves the No column empty; as the default
    ''' baseIndex it makes INSERT_AFTER insert at row 0.
    ''' </summary>
    Public Const NO_NUMBER As Integer = -1  'Address やlvwのNo column管理外

    ''' <summary>GPX データを ListView に登録(統合版)</summary>
    Public Sub RegisterGpxListItems(lv As ListView,
                                    items As List(Of frmMain.T_GPX_LISTITEM),
                                    mode As Integer,
                                    Optional baseIndex As Integer = NO_NUMBER,
                                    Optional trimTail As Boolean = False,
                                    Optional srcNoList As IList(Of Integer) = Nothing,
                                    Optional appendOnFail As Boolean = False)
        ' Null or empty input returns before the progress bracket is opened, so no PROGRESS_END
        ' call is owed.
        If lv Is Nothing OrElse items Is Nothing OrElse items.Count = 0 Then Return

        Dim prgText As String = "Registering GPX List"
        ProgressHub.PROGRESS_BEGIN(prgText)

        ' Redraw is suspended for the whole batch; EndUpdate sits in Finally so the list repaints
        ' even if a step throws.
        lv.BeginUpdate()
        Try
            ' A mode value outside the four constants falls through with no change to the list.
            Select Case mode
                Case GpxListViewRegister.REGMODE_TOP_NEW
                    ' Check marks are cleared with the rows because they are looked up by row
                    ' Name, and every old name disappears here.
                    lv.Items.Clear()
                    ChkMarkManagerModule.ClearAllChkMarks()
                    InsertBlockWithCreateItem(lv, items, startPos:=0, prgText:=prgText)

                Case GpxListViewRegister.REGMODE_INSERT_AFTER
                    ' Inserts just after baseIndex, clamped to the list: with 10 rows, baseIndex 4
                    ' gives position 5, baseIndex 20 gives 10 (the end), and the default -1 gives
                    ' 0 (the top).
                    Dim insPos = Math.Max(0, Math.Min(lv.Items.Count, baseIndex + 1))
                    InsertBlockWithCreateItem(lv, items, startPos:=insPos, prgText:=prgText)

                Case GpxListViewRegister.REGMODE_APPEND
                    InsertBlockWithCreateItem(lv, items, startPos:=lv.Items.Count, prgText:=prgText)

                Case GpxListViewRegister.REGMODE_OVERWRITE
                    ' Rows are located by the numbers in srcNoList, which must pair one to one
                    ' with items by index.
                    OverwriteItemsByNoWithTag(lv, items,
                                              srcNoList:=srcNoList,
                                              appendOnFail:=appendOnFail,
                                              prgText:=prgText)
            End Select
        Finally
            lv.EndUpdate()
        End Try

        ProgressHub.PROGRESS_END(prgText)

    End Sub


    ''' <summary>
    ''' Inserts items as one contiguous block starting at startPos, keeping their order, with an
    ''' empty No on each new row and the time shown in Globals.myTimeZone.
    ''' </summary>
    Private Sub InsertBlockWithCreateItem(lv As ListView,
                                          items As List(Of frmMain.T_GPX_LISTITEM),
                                          startPos As Integer,
                                          prgText As String)
        ' startPos is clamped again because the overwrite path also calls this directly with the
        ' current count.
        Dim insertAt As Integer = Math.Max(0, Math.Min(lv.Items.Count, startPos))
        For i As Integer = 0 To items.Count - 1
            Dim lvi = CreateItem(items(i), NO_NUMBER, Globals.myTimeZone)
            ' Position insertAt + i puts item i right after item i - 1, so a three-item block
            ' inserted at 3 fills rows 3, 4 and 5 and pushes later rows down.
            lv.Items.Insert(insertAt + i, lvi)
            ' Progress is reported for every item here, unlike the overwrite loop, which throttles
            ' it.
            ProgressHub.PROGRESS_UPDATEEX(i + 1, items.Count, prgText)
        Next
    End Sub

    ''' <summary>
    ''' Writes each item into the existing row whose No column reads srcNoList at the same index,
    ''' replacing its Tag and all displayed text without moving rows. Numbers that match no row are
    ''' either logged or appended, depending on appendOnFail.
    ''' </summary>
    Private Sub OverwriteItemsByNoWithTag(lv As ListView,
                                         items As List(Of frmMain.T_GPX_LISTITEM),
                                         srcNoList As IList(Of Integer),
                                         appendOnFail As Boolean,
                                         prgText As String)

        If lv Is Nothing OrElse items Is Nothing OrElse items.Count = 0 Then Return

        ' A missing or mismatched srcNoList is reported through CM.ErrMsg and nothing is written.
        If srcNoList Is Nothing OrElse srcNoList.Count <> items.Count Then
            CM.ErrMsg("Invalid overwrite source: the count of srcNoList does not match items")
            Return
        End If

        Dim missing As New List(Of Integer)
        Dim noToIndex As New Dictionary(Of Integer, Integer)  ' No(1-based) -> index(0-based)

        'Number Table, worst case(not found) はO(N^2)に近づくが, T93 ccx,esj で約 0.21secなので,
        'GPXファイルそのままread -> regist でも1000ポイント/secを保証できるためそのまま運用
        '今後トラック編集では可変時間のfor切り替え以外は定数時間を目指す
        '1) No -> Index のテーブルを事前構築(重複は最初を尊重)
        For i As Integer = 0 To lv.Items.Count - 1
            Dim no As Integer
            ' Rows whose No text is absent or not an integer, such as the empty No of freshly
            ' inserted rows, stay out of the table and can be matched by neither lookup.
            If lv.Items(i).SubItems.Count > LVW_NO AndAlso
            Integer.TryParse(lv.Items(i).SubItems(LVW_NO).Text, NumberStyles.Integer, CultureInfo.InvariantCulture, no) Then
                If Not noToIndex.ContainsKey(no) Then noToIndex.Add(no, i)
            End If
        Next

        Dim total As Integer = items.Count
        ' Progress is throttled to roughly 200 updates: 1000 items give a step of 5, so updates
        ' fire at idx 0, 5, 10 and at the last item; under 200 items the step is 1.
        Dim everyProgress As Integer = Math.Max(1, total \ 200)

        For idx As Integer = 0 To total - 1
            Dim targetNo As Integer = srcNoList(idx)

            '2) まず行番号＝No で即決(要素のtable 一致を優先)
            Dim hitIdx As Integer = -1
            Dim expectNo As String = targetNo.ToString(CultureInfo.InvariantCulture)
            ' The row at position targetNo - 1 is accepted only if its No text is exactly
            ' targetNo, so a list still numbered 1..N resolves without the table. For example,
            ' targetNo 7 checks row 6; if an insertion pushed that row's text to 8, the table
            ' lookup takes over.
            If targetNo > 0 AndAlso targetNo <= lv.Items.Count Then
                Dim it = lv.Items(targetNo - 1)
                If it.SubItems.Count > LVW_NO AndAlso
                   String.Equals(it.SubItems(LVW_NO).Text, expectNo, StringComparison.Ordinal) Then
                    hitIdx = targetNo - 1
                End If
            End If

            '3) テーブル検索(重複は最初を採択)
            If hitIdx < 0 AndAlso Not noToIndex.TryGetValue(targetNo, hitIdx) Then
                ' TryGetValue sets hitIdx to 0 when the key is absent, so it is reset to -1 here;
                ' otherwise a miss would overwrite row 0. The call is skipped entirely when the
                ' fast path already hit.
                hitIdx = -1
            End If

            If hitIdx >= 0 Then
                ' The table built before this loop stays valid because overwriting never inserts
                ' or removes rows; only the append after the loop changes the count.
                Dim lvi = lv.Items(hitIdx)
                lvi.Tag = items(idx)
                FillItem(lvi, items(idx))
                ' Rewrites the No text to its plain invariant form when the table matched a
                ' differently written value that parses the same, for example "007" becomes "7".
                If lvi.SubItems(LVW_NO).Text <> expectNo Then
                    lvi.SubItems(LVW_NO).Text = expectNo
                End If
            Else
                missing.Add(targetNo)
            End If


            If (idx Mod everyProgress = 0) OrElse (idx = total - 1) Then
                ProgressHub.PROGRESS_UPDATEEX(idx + 1, total, prgText)
            End If
        Next

        If missing.Count > 0 Then
            If appendOnFail = False Then 'GPX file下端追加分のエラーをなくす仮処置
                CM.DebOut($"[MAP][EDT][GPX][NG:{String.Join(",", missing)}]")
            Else
                ' Every item whose number is in the missing set is appended at the end in items
                ' order; if srcNoList repeats a missing number, each of those items is appended.
                Dim missSet As New HashSet(Of Integer)(missing)
                Dim addItems As New List(Of frmMain.T_GPX_LISTITEM)
                For idx As Integer = 0 To items.Count - 1
                    If missSet.Contains(srcNoList(idx)) Then addItems.Add(items(idx))
                Next
                If addItems.Count > 0 Then
                    ' Appended rows come from CreateItem with an empty No, so a later overwrite
                    ' cannot find them by No until RenumberNoColumn numbers them.
                    InsertBlockWithCreateItem(lv, addItems, startPos:=lv.Items.Count, prgText:=prgText)
                End If
            End If
        End If
    End Sub

    ''' <summary>GPX行の ListViewItem 生成(全row共通用)</summary>
    Public Function CreateItem(gdt As frmMain.T_GPX_LISTITEM, no As Long, Optional tz As TimeZoneInfo = Nothing,
                               Optional TimeBlank As Boolean = False, Optional BlankSlope As Boolean = False) As ListViewItem

        ' NO_NUMBER (-1) gives an empty No column; any other value, for example 12, is written as
        ' "12". When tz is left as Nothing, the time is shown as the stored UTC value without
        ' conversion.
        Dim wNo As String = If(no = NO_NUMBER, String.Empty, no.ToString(CultureInfo.InvariantCulture))
        Dim lvi As New ListViewItem(wNo)

        ' The Name key must exist before ApplyToSubItems runs, since the check mark text and
        ' interpolation mark are looked up by Name.
        EnsureUid(lvi)

        ' Pads the row so every column index up to LVW_LAST exists before text is written into it.
        While lvi.SubItems.Count <= LVW_LAST
            lvi.SubItems.Add(String.Empty)
        End While

        'Time表示の為の処理
        ApplyToSubItems(lvi, gdt, BlankSlope:=BlankSlope, TimeBlank:=TimeBlank, dispTZ:=tz)
        ' Writes wNo at whatever column index LVW_NO names; the constructor only filled the first
        ' column.
        lvi.SubItems(LVW_NO).Text = wNo

        Return lvi
    End Function

    ''' <summary>ListViewItem に稳定キーを付与(表示Textには入らない)</summary>
    Private Sub EnsureUid(it As ListViewItem)
        If it Is Nothing Then Exit Sub
        ' On a new item the Name is always empty, so each created row gets a fresh 32-hex-digit
        ' GUID; an existing Name is kept.
        If String.IsNullOrEmpty(it.Name) Then
            it.Name = Guid.NewGuid().ToString("N")
        End If

    End Sub


    ''' <summary>
    ''' Returns the default Date for ticks of zero or less. The ticks are reread as UTC whatever the
    ''' source Kind was, and the converted result is marked Unspecified so it is not taken for UTC
    ''' or local time.
    ''' </summary>
    Private Function UtcTicksToLocal(ticks As Long, tz As TimeZoneInfo) As Date
        If ticks <= 0 Then Return Nothing
        Dim u = DateTime.SpecifyKind(New Date(ticks), DateTimeKind.Utc)
        Return DateTime.SpecifyKind(TimeZoneInfo.ConvertTimeFromUtc(u, tz), DateTimeKind.Unspecified)
    End Function


    ''' <summary>
    ''' ListViewItem.Tag から各 SubItem の表示文字列を再構築する(表示の唯一の窓口)
    ''' </summary>
    Public Sub FillItem(item As ListViewItem, gdt As frmMain.T_GPX_LISTITEM)

        ' FillItem always displays in Globals.myTimeZone and never blanks the time or slope,
        ' unlike CreateItem, which takes those as options.
        While item.SubItems.Count <= LVW_LAST
            item.SubItems.Add(String.Empty)
        End While

        ApplyToSubItems(item, gdt, dispTZ:=Globals.myTimeZone)

    End Sub

    ''' <summary>指定された gdt の内容で item の Tag と SubItems を更新する(FillItem と CreateItem の共通ロジック)</summary>
    Public Sub ApplyToSubItems(item As ListViewItem, gdt As frmMain.T_GPX_LISTITEM, Optional BlankSlope As Boolean = False, Optional TimeBlank As Boolean = False, Optional dispTZ As TimeZoneInfo = Nothing)
        ' The Tag is replaced first, so the row's data and its text always come from the same gdt.
        item.Tag = gdt

        'Time表示の為の処理
        Dim wTime As String
        ' TimeBlank wins over everything. An unset TimeUtc is printed as-is so no zone offset is
        ' applied to it. With no dispTZ the stored UTC value is shown. Every branch uses the same
        ' invariant pattern with millisecond precision.
        If TimeBlank Then
            wTime = String.Empty
        ElseIf gdt.TimeUtc = Nothing Then 'Kind.Utc,MinValue(0001.1.1 00:00.000)
            wTime = gdt.TimeUtc.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
        ElseIf dispTZ IsNot Nothing Then
            ' SpecifyKind forces UTC because ConvertTimeFromUtc rejects a Date whose Kind is
            ' Local.
            wTime = TimeZoneInfo.ConvertTimeFromUtc(
                        DateTime.SpecifyKind(gdt.TimeUtc, DateTimeKind.Utc), dispTZ
                    ).ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
        Else
            wTime = gdt.TimeUtc.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
        End If

        ' The interpolation mark is synced before BuildChkText reads the marks, so the check
        ' column reflects gdt.IsInterpolated on this same pass.
        ChkMarkManagerModule.SyncInterpolationMark(item.Name, gdt.IsInterpolated)

        GpxSlope.SetSubItemTextIfChanged(item, LVW_CHK, ChkMarkManagerModule.BuildChkText(item.Name))
        GpxSlope.SetSubItemTextIfChanged(item, LVW_TIME, wTime)
        ' Coordinates use 10 decimals and measures use 2, all with the invariant culture so a
        ' decimal point is used on any locale; a slope of 3.14159 shows as "3.14".
        GpxSlope.SetSubItemTextIfChanged(item, LVW_LATI, gdt.Latitude.ToString("F10", CultureInfo.InvariantCulture))
        GpxSlope.SetSubItemTextIfChanged(item, LVW_LONG, gdt.Longitude.ToString("F10", CultureInfo.InvariantCulture))
        GpxSlope.SetSubItemTextIfChanged(item, LVW_ELEV, gdt.Elevation.ToString("F2", CultureInfo.InvariantCulture))
        ' NaN marks a missing measure and shows as an empty cell.
        GpxSlope.SetSubItemTextIfChanged(item, LVW_SPED, If(Double.IsNaN(gdt.Speed), String.Empty, gdt.Speed.ToString("F2", CultureInfo.InvariantCulture)))
        GpxSlope.SetSubItemTextIfChanged(item, LVW_DIST, If(Double.IsNaN(gdt.Distance), String.Empty, gdt.Distance.ToString("F2", CultureInfo.InvariantCulture)))
        GpxSlope.SetSubItemTextIfChanged(item, LVW_DGAP, If(Double.IsNaN(gdt.Gap), String.Empty, gdt.Gap.ToString("F2", CultureInfo.InvariantCulture)))
        ' BlankSlope empties the slope cell even when a value exists.
        If BlankSlope OrElse Double.IsNaN(gdt.Slope) Then 'resync 時 一旦slopeを消す(Under Test)
            GpxSlope.SetSubItemTextIfChanged(item, LVW_SLOP, "")
        Else
            GpxSlope.SetSubItemTextIfChanged(item, LVW_SLOP, gdt.Slope.ToString("F2", CultureInfo.InvariantCulture))
        End If
        ' A Nothing value shows as an empty cell.
        GpxSlope.SetSubItemTextIfChanged(item, LVW_HEAD, If(gdt.Heading, String.Empty))
        ' A heart rate of zero or below is treated as absent.
        GpxSlope.SetSubItemTextIfChanged(item, LVW_HR, If(gdt.HR <= 0, String.Empty, gdt.HR.ToString(CultureInfo.InvariantCulture)))
        GpxSlope.SetSubItemTextIfChanged(item, LVW_CAD, If(Double.IsNaN(gdt.Cadence), String.Empty, gdt.Cadence.ToString("F2", CultureInfo.InvariantCulture)))
        GpxSlope.SetSubItemTextIfChanged(item, LVW_PWR, If(Double.IsNaN(gdt.Power), String.Empty, gdt.Power.ToString("F2", CultureInfo.InvariantCulture)))
        GpxSlope.SetSubItemTextIfChanged(item, LVW_ATMP, If(Double.IsNaN(gdt.AirTemp), String.Empty, gdt.AirTemp.ToString("F2", CultureInfo.InvariantCulture)))
        GpxSlope.SetSubItemTextIfChanged(item, LVW_LABL, If(gdt.Label, String.Empty))
        GpxSlope.SetSubItemTextIfChanged(item, LVW_DESC, If(gdt.Description, String.Empty))

    End Sub


    ''' <summary>No 列に現在の Sequence 番号を再振りし, チェックマークと干渉しない</summary>
    Public Sub RenumberNoColumn(lv As ListView)
        ' Returns before opening progress when there is nothing to number.
        If lv Is Nothing OrElse lv.Items.Count = 0 Then Exit Sub

        Dim prgText As String = "Renumbering GPX List"
        ProgressHub.PROGRESS_BEGIN(prgText)

        ' Writes 1..N into the No column only; the check column and other cells are untouched, and
        ' cells that already hold the right number are not rewritten.
        ListViewBoost.WithRedrawSuspended(lv, Sub()
                                                  Dim total = lv.Items.Count
                                                  For i As Integer = 0 To total - 1
                                                      Dim newText = (i + 1).ToString(CultureInfo.InvariantCulture)
                                                      Dim it = lv.Items(i)
                                                      If it.SubItems(LVW_NO).Text <> newText Then
                                                          it.SubItems(LVW_NO).Text = newText
                                                      End If
                                                      ProgressHub.PROGRESS_UPDATEEX(i + 1, total, prgText)
                                                  Next
                                              End Sub)
        ProgressHub.PROGRESS_END(prgText)

    End Sub


    ''' <summary>
    ''' Builds one row with an empty No and the time shown as stored UTC, because no tz is passed.
    ''' Inserts it at insertIndex, or appends it when the index is negative or past the last row,
    ''' and returns its final position. Unless silent, it becomes the only selected and focused row
    ''' and is scrolled into view.
    ''' </summary>
    Public Function AddGpxListViewAt(lvw As ListView, gdt As frmMain.T_GPX_LISTITEM, insertIndex As Integer, Optional silent As Boolean = False) As Integer

        Dim lvi = CreateItem(gdt, NO_NUMBER)

        If insertIndex >= 0 AndAlso insertIndex < lvw.Items.Count Then
            lvw.Items.Insert(insertIndex, lvi)
        Else
            lvw.Items.Add(lvi)
        End If

        If Not silent Then
            lvw.SelectedItems.Clear()
            lvi.Selected = True
            lvi.Focused = True
            lvi.EnsureVisible()
        End If

        Return lvi.Index

    End Function

    ''' <summary>
    ''' Rewrites only the time column, always from each row's Tag and never from the displayed text,
    ''' so switching zones repeatedly does not stack offsets.
    ''' </summary>
    Public Sub RedrawTimesForTimeZone(lvw As ListView, tz As TimeZoneInfo)
        If lvw Is Nothing OrElse tz Is Nothing Then Exit Sub

        Dim prgText As String = "Updating Time Zone"
        ProgressHub.PROGRESS_BEGIN(prgText)

        ListViewBoost.WithRedrawSuspended(lvw, Sub()
                                                   Dim total = lvw.Items.Count
                                                   For i As Integer = 0 To total - 1
                                                       Dim it = lvw.Items(i)
                                                       ' Rows without a time column, without a
                                                       ' T_GPX_LISTITEM Tag, or with an unset time keep
                                                       ' their current text.
                                                       If it Is Nothing OrElse it.SubItems.Count <= LVW_TIME Then Continue For

                                                       Dim gdt = TryCast(it.Tag, frmMain.T_GPX_LISTITEM)
                                                       If gdt Is Nothing OrElse gdt.TimeUtc = Nothing Then Continue For

                                                       Dim local As Date = UtcTicksToLocal(gdt.TimeUtc.Ticks, tz)
                                                       Dim s = local.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)

                                                       Dim sub2 = it.SubItems(LVW_TIME)
                                                       ' Compared ordinally so only cells whose text
                                                       ' changes are written.
                                                       If Not String.Equals(sub2.Text, s, StringComparison.Ordinal) Then
                                                           sub2.Text = s
                                                       End If

                                                       ProgressHub.PROGRESS_UPDATEEX(i + 1, total, prgText)
                                                   Next
                                               End Sub)
        ProgressHub.PROGRESS_END(prgText)

    End Sub

End Module
