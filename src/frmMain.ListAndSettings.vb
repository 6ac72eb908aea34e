' Connects the main GPX list to the map, statistics and settings windows. Deleting selected rows
' goes through three steps: fast removal, recalculation, and a resync of master rows, view rows,
' map and stats. Bursts of selection changes are collapsed by a timer into a single stats refresh.
' File paths arrive from another process through WM_COPYDATA, and command-line switches are run
' once in the Shown handler before input is unblocked. Layout, slope, stats, time zone and
' parameter settings are read from and written to an INI file, with slope gap and distance kept in
' km on disk and multiplied by 1000 in memory.
Imports System.ComponentModel
Imports System.Dynamic
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text.Json
Imports MetadataExtractor

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form
    Implements IDpiChangeClient

#Region "Constants, Variables"

    '============================================================================
    ' Select form of map
    '============================================================================
    Public Sub ViewMapForm(ByVal MapMode As Integer)
        ' A missing or disposed map form only produces an error message, and the mode is left
        ' unchanged.
        If (MapForm Is Nothing) OrElse (MapForm.IsDisposed) Then
            ErrMsg("Map form not found.", "")
            Exit Sub
        End If

        ' The mode is stored even when the form is already visible, so later calls act on the mode
        ' requested here.
        MapForm.MAP_MODE = MapMode
        If MapForm.Visible = False Then
            MapForm.Show()
        End If

        ' 最小化時は解除
        If MapForm.WindowState = FormWindowState.Minimized Then
            MapForm.WindowState = FormWindowState.Normal
        End If

        ' Reapplies the colour coding currently chosen in the map's combo box each time the map is
        ' brought up.
        MapForm.ColorCodinChenge(MapForm.cmbColorCoding.SelectedIndex)

        ' 前面へ
        MapForm.Activate()
        MapForm.BringToFront()
        DebOut(String.Format("[MAP][FRM][X:{0}][Y:{1}][W:{2}][H:{3}][State:{4}]",
                             MapForm.Left, MapForm.Top, MapForm.Width, MapForm.Height, MapForm.WindowState), CM.LVL_DEBUG)
    End Sub
    ''' <summary>
    ''' The order matters: the mode is switched first, then the form is shown, then the rows of lv
    ''' are loaded, and last the side panel is set back to its current expand state.
    ''' </summary>
    Public Sub ShowMapFromListView(ByVal lv As ListView, ByVal MapMode As Integer, ByVal nn As Integer, ByVal mm As Integer, Optional ByVal flgMC As Boolean = True)
        ' Map Mode Setting
        Call MapForm.ModeChange(MapMode)

        ' Select form
        Call ViewMapForm(MapMode)

        ' Setting Data
        MapForm.ShowGpxData(lv, True, Nothing, flgMC)

        ' 展開
        MapForm.CtrlSidePanel(MapForm.isExpand)

    End Sub
    ''' <summary>
    ''' Minutes and seconds come from the TimeSpan's own components, so 1 day 2:03:04 shows as
    ''' "26:03:04".
    ''' </summary>
    Public Sub UpdateTotalTime(time As TimeSpan)
        ' Hours are the total hours, so days are included. Example: 25 hours shows as
        ' "25:00:00".
        stpSlope.Text = "Time: " & String.Format("{0:00}:{1:mm\:ss}", Math.Floor(time.TotalHours), time)
    End Sub
    ''' <summary>
    ''' ToolStripProgressBar.Value throws outside its Minimum..Maximum, so the input is clamped to
    ''' 0..100 first; for example, 150 becomes 100 and -5 becomes 0.
    ''' </summary>
    Public Sub ProgressBarUpdate(ByVal value As Integer)
        If stpBar IsNot Nothing Then
            stpBar.Value = Math.Max(0, Math.Min(100, value))
        End If
    End Sub
    ''' <summary>
    ''' Repaints only when the text actually changes, and Owner.Update paints at once, so the
    ''' message appears even while the UI thread stays busy with long synchronous work.
    ''' </summary>
    Public Sub UpdateMsg(ByVal msg As String)
        If stpMsg.Text <> msg Then
            stpMsg.Text = msg
            stpMsg.Owner.Update()
        End If
    End Sub

    '============================================================================
    ' ListView Seleced item delete
    '============================================================================
    Private Sub lvwDeleteItem(lvw As ListView)
        ' With nothing selected, no confirmation dialog is shown.
        If lvw.SelectedItems.Count = 0 Then Exit Sub

        ' If the user cancels, the list, row stores, map and stats are all left untouched.
        If Not ConfirmDialogs.ConfirmDelete(False) Then Return

        lvwDeleteFast(lvw, True)  ' ← 選択削除 (No:を付け直す)
        ' The deleted rows were the selection, so the map's counter has no row to show.
        mapForm.UpdateListViewCount(0, lvw.Items.Count)

        ' When rows remain, the whole list is recalculated from row 0, and the recalc menu check
        ' drives four of the flags; master rows are then committed from the list before the view
        ' rows are refreshed, so both hold the recalculated values.
        If 0 < lvw.Items.Count Then
            GpxListViewCalc.RecalcGpxListView(lvw, 0, -1, True,
                                              mnuEditReCalc.Checked,
                                              mnuEditReCalc.Checked,
                                              True,
                                              mnuEditReCalc.Checked,
                                              mnuEditReCalc.Checked,
                                              prmSlope,
                                              Me, "MAIN", False)

            ' ★ MasterRows に同期
            GpxFileIO.CommitMasterRowsFromLvwGpx(lvw, Me, False)

            ' ★ CheckStateなど鮮度ズレを解消
            GpxFileIO.RefreshViewRowsAndRender(lvw, Globals.myTimeZone, Me, False, True, mnuEditReCalc.Checked)

            ' The map is redrawn only in view mode while it is showing; in edit mode the map is
            ' left as it is here.
            Select Case mapForm.MAP_MODE
                Case MAP_MODE_VIEW
                    If mapForm.IsShowing(False) Then
                        MapAction(MAP_MODE_VIEW, 0, True)
                    End If
            End Select

            ' -------------------------------
            ' 統計の更新
            ' -------------------------------
            ShowStats(True, False)
        Else
            ' With the list empty, both row stores are cleared, stats are rebuilt from the empty
            ' list, and the map is cleared, passing whether it is in view mode.
            MasterRows.Clear()
            ViewRows.Clear()
            statsForm.BuildStats_ALL(lvwGpx)
            mapForm.MapClearAll(mapForm.MAP_MODE = MAP_MODE_VIEW)
        End If
    End Sub

    '============================================================================
    ' ListViewの選択アイテムを高速削除
    '   flgReNo = True:   削除後 No:を付け直す
    '   flgReNo = False:  削除のみで No:の付け直しはしない
    '============================================================================
    Private Sub lvwDeleteFast(ByVal lvw As ListView, ByVal flgReNo As Boolean)
        '--- 1. 選択されているアイテムが 0 件なら何もしない
        Dim selCount As Integer = lvw.SelectedIndices.Count
        If selCount = 0 Then Exit Sub

        ' Lap timings are recorded around each phase of the delete.
        LapStopwatch.SW_BEGIN("DEL")
        '--- 2. 再描画停止＆ソート保存
        Dim saveComparer As IComparer = lvw.ListViewItemSorter
        Dim saveSorting As SortOrder = lvw.Sorting
        lvw.ListViewItemSorter = Nothing
        lvw.Sorting = SortOrder.None
        lvw.BeginUpdate()
        LapStopwatch.SW_LAP("BEGIN")

        '--- 3. 削除方法を選択すると削除速度がUPする
        Dim total As Integer = lvw.Items.Count

        ' Chooses the strategy by selection size: with 300 rows, 100 selected gives 300 >= 300 and
        ' the list is rebuilt, while 99 selected gives 297 < 300 and the reverse RemoveAt loop is
        ' used.
        If selCount * 3 >= total Then
            '=== 「残す方法」：選択分を“捨てて”残りで完全再構築 ===
            LapStopwatch.SW_LAP("KEEP->")
            ' The capacity is the exact number of rows that survive.
            Dim kept As New List(Of ListViewItem)(total - selCount)
            ' One flag per row position, with upper bound total-1, marks which rows go.
            Dim markDeleted(total - 1) As Boolean

            ' ① 削除マーク
            For Each idx As Integer In lvw.SelectedIndices
                markDeleted(idx) = True
            Next

            ' ② 残す行だけ格納
            For i As Integer = 0 To total - 1
                If markDeleted(i) = False Then
                    ' Surviving items keep their original relative order.
                    kept.Add(lvw.Items(i))
                End If
            Next

            ' ③ ListView を完全リセットして kept を投入
            lvw.Items.Clear()
            ' Clear detaches the kept items from the list, which lets the same ListViewItem
            ' objects be added back in one call.
            lvw.Items.AddRange(kept.ToArray())
            LapStopwatch.SW_LAP("<-KEEP")
        Else
            '=== 推奨パス：選択行が1/3未満なら逆順 RemoveAt ===
            LapStopwatch.SW_LAP("REMOVE->")
            ' Walking from the last selected index down means each removal only drops the entry
            ' just used from SelectedIndices, so the lower positions still to be removed stay
            ' valid.
            For i As Integer = lvw.SelectedIndices.Count - 1 To 0 Step -1
                lvw.Items.RemoveAt(lvw.SelectedIndices(i))
            Next
            LapStopwatch.SW_LAP("<-REMOVE")
        End If

        '--- 4. 連番号ふり直し
        If flgReNo = True Then
            ' Renumbering runs while redraw is still suspended.
            mapForm.RenumberListViewNo(lvwGpx, "MAIN", False)
        End If

        LapStopwatch.SW_LAP("RENO")
        '--- 5. 再描画許可＆ソート復元
        lvw.EndUpdate()
        LapStopwatch.SW_END("END")

        ' Putting the sorter and sort order back re-sorts the list once here, rather than on each
        ' change.
        lvw.ListViewItemSorter = saveComparer
        lvw.Sorting = saveSorting
    End Sub
    ''' <summary>
    ''' Steps the status bar from 0 to 100 with a 100 ms pause each, about 10 seconds in total, on
    ''' the calling thread.
    ''' </summary>
    Private Sub StpToolStripMenuItem_Click(sender As Object, e As EventArgs)
        For idx = 0 To 100
            ProgressBarUpdate(idx)
            System.Threading.Thread.Sleep(100) ' Pause 100ms
        Next
    End Sub
    Private Sub lvwGpx_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lvwGpx.SelectedIndexChanged
        ' Each selection change restarts the timer, so a burst of changes leads to a single update
        ' once TIMER_SELECT_AGGREGATE milliseconds pass without another change.
        timLvwSel.Stop()
        timLvwSel.Interval = TIMER_SELECT_AGGREGATE
        timLvwSel.Start()
    End Sub
    Private Sub timLvwSel_Tick(sender As Object, e As EventArgs) Handles timLvwSel.Tick
        ' The timer is stopped first so it fires only once per burst.
        timLvwSel.Stop()
        lvwSelectChange()
    End Sub
    Private Sub lvwSelectChange()
        ' When the selection ends up empty, the previous statistics stay on screen.
        If lvwGpx.SelectedItems.Count = 0 Then Exit Sub
        ShowStats(True, False)
    End Sub

    Private Sub ViewToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles mnuMapView.Click
        ' Logs whether application input is currently blocked when the menu is used.
        DebOut(String.Format("[BLK][MENU][MAP_VIEW][BLOCKED:{0}]", AppInputBlocker.IsBlocked()), CM.LVL_DEBUG)
        ' The menu table decides whether the item is allowed under the current license mode.
        If MenuTable.AllowMenu(MENU_TABLE_MAIN, sender, LicenseManager.LICENSE_MODE) = True Then
            MapAction(MAP_MODE_VIEW, 0, True)
        End If
    End Sub
    Private Sub EditToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles mnuMapEdit.Click
        ' this procedure executed only menu event

        If LicenseManager.LICENSE_MODE = 1 Then ' Trial
            ' Trial mode checks the trial-specific table, and every other mode checks the main
            ' table.
            If MenuTable.AllowMenu(MENU_TABLE_TRIALSP, sender, LicenseManager.LICENSE_MODE) = False Then
                Exit Sub
            End If
        Else
            If MenuTable.AllowMenu(MENU_TABLE_MAIN, sender, LicenseManager.LICENSE_MODE) = False Then
                Exit Sub
            End If
        End If
        MapAction(MAP_MODE_EDIT, 1, True)
    End Sub

    Private Sub NOS(cmd As String)
        Dim ImgPointIndex As Integer
        ' A non-numeric value falls back to index 0.
        If Integer.TryParse(cmd, ImgPointIndex) = False Then
            ImgPointIndex = 0
        End If
    End Sub

#End Region

#Region "Forms"

#End Region

#Region "EXTERNAL PROC"

#End Region

#Region "LOAD/SAVE Setting"

    ''' <summary>
    ''' Intercepts WM_COPYDATA messages tagged COPYDATA_GPX; any other message, or other dwData,
    ''' falls through to the base handler.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)

        If m.Msg = WM_COPYDATA Then
            Dim cds As COPYDATASTRUCT = CType(Marshal.PtrToStructure(m.LParam, GetType(COPYDATASTRUCT)), COPYDATASTRUCT)

            If cds.dwData.ToInt64() = COPYDATA_GPX Then ' Type:GPX
                ' lpData is read as a null-terminated UTF-16 string, copied while the sender's
                ' data is still valid during this message.
                Dim gpxFilePath As String = Marshal.PtrToStringUni(cds.lpData)
                If String.IsNullOrWhiteSpace(gpxFilePath) = False Then
                    DebOut(String.Format("[IPC][GPX][RCV][{0}]", gpxFilePath), CM.LVL_DEBUG)

                    ' Opening is posted rather than run inline, so the sending process gets its
                    ' reply before the file load starts.
                    Me.BeginInvoke(New Action(Of String)(AddressOf OpenAssociatedGpx), gpxFilePath)
                End If
                ' Returns 1 to mark the message as handled, even when the path was blank and
                ' nothing was opened.
                m.Result = New IntPtr(1)
                Exit Sub
            End If
        End If

        MyBase.WndProc(m)
    End Sub
    Private Sub OpenAssociatedGpx(ByVal gpxFilePath As String)
        ' Uses the same permission gate as File > Open New, and the same open mode 3 as the /F
        ' switch.
        If AllowMainMenu(mnuFileOpenNew) = True Then
            DebOut(String.Format("[FIL][OPE][ASC][{0}]", gpxFilePath), CM.LVL_DEBUG)
            OpenFileGpx(gpxFilePath, 3, 0, 0)
        End If
    End Sub


    Private Sub ArgsProc()
        Dim args As System.Collections.ObjectModel.ReadOnlyCollection(Of String)
        args = My.Application.CommandLineArgs

        ' Switches prefixed with "/" are parsed into a key/value dictionary, and each key is
        ' handled on its own.
        Dim dic As Dictionary(Of String, String) = ParseArguments("/", args)
        DebOut(String.Format("[ARG][Cnt:{0}]", dic.Count.ToString), CM.LVL_DEBUG)

        If 0 < dic.Count Then
            For Each kvp As KeyValuePair(Of String, String) In dic
                DebOut(String.Format("[ARG][KEY][{0}]", kvp.Key), CM.LVL_INFO)

                Select Case kvp.Key
                    '--- File
                    Case "F"
                        ' A denied key is skipped with Continue For, which also skips the log line
                        ' at the end of the loop for that key.
                        If AllowMainMenu(mnuFileOpenNew) = False Then Continue For
                        DebOut(String.Format("[FIL][OPE][TXT][{0}]", kvp.Value), CM.LVL_DEBUG)
                        OpenFileGpx(kvp.Value, 3, 0, 0)

                    Case "MAP"  ' /MAP [file]
                        If AllowMainMenu(mnuFileOption) = False Then Continue For
                        InputTextFileProc.CmdMapSource(mapForm, kvp.Value)

                    Case "ME"  ' /ME
                        If AllowMainMenu(mnuMapEdit) = False Then Continue For
                        MapAction(MAP_MODE_EDIT, 1, True)
                    Case "MV"  ' /MV
                        If AllowMainMenu(mnuMapView) = False Then Continue For
                        MapAction(MAP_MODE_VIEW, 0, True)
                    Case "MW"  ' /MW
                        If AllowMainMenu(mnuMapWalk) = False Then Continue For
                        goWalk()
                    Case "MS"  ' /MS
                        If AllowMainMenu(mnuMapStats) = False Then Continue For
                        ShowStats(True, True)
                    Case "PF"  ' /PF [file]
                        If mapForm.AllowMapMenu(mapForm.mnuMapToolLinkPhotoGo) = False Then Continue For
                        mapForm.LinkGpxPhoto(kvp.Value, lvwGpx, Nothing)
                    Case "NOS"
                        NOS(kvp.Value)
                    Case "C"
                        If AllowMainMenu(mnuFileOpenText) = False Then Continue For
                        InputTextFileProc.OpenFileText(Me, kvp.Value)
                    Case "FDM"
                        ' The FDM, FVE, FAJ and FHD switches only set global flags, with no menu
                        ' permission check.
                        Globals.flgSkipMapDelete = True

                    Case "FVE"
                        Globals.flgSkipMapViewEdit = True

                    Case "FAJ"
                        Globals.flgSkipAutoAdjust = True
                    Case "FHD"
                        Globals.flgHeadingUpCalc = True
                End Select
                DebOut(String.Format("[ARG][{0}][{1}]", kvp.Key, kvp.Value), CM.LVL_DEBUG)
            Next
        End If
    End Sub

    Private Sub frmMain_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' BOOT_MODE stays BOOT_SHOW during the startup work below and switches to BOOT_RUN only at
        ' the end.
        Globals.BOOT_MODE = Globals.BOOT_SHOW ' Booting
        DebOut(String.Format("[MAI][FRM][X:{0}][Y:{1}][W:{2}][H:{3}]", Left, Top, Width, Height), CM.LVL_DEBUG)

        DebOut(String.Format("[MAI][STP][{0}][{1}][{2}]", stp.Height, stpMsg.Height, stpBar.Height), CM.LVL_DEBUG)

        ' DPI adjustment runs before any command-line action opens files or windows.
        DpiApplyStartup()

        ' Start App 
        ' - command line 
        ArgsProc()

        mnuDebug.Enabled = False
        mnuDebug.Visible = False
        '[Lock] Unlock (Core Block4)
        AppInputBlocker.Unblock("MAIN")
        LapStopwatch.SW_END("BOOT")
        Globals.BOOT_MODE = Globals.BOOT_RUN ' Booted
    End Sub

    Private Sub COPYToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles mnuEditCopy.Click
        ' check menu enable
        ' Windiw & Operation mode
        If MenuTable.AllowMenu(MENU_TABLE_MAIN, sender, LicenseManager.LICENSE_MODE) = False Then
            Exit Sub
        End If

        CopySelectedRowsToClipboard(lvwGpx)
    End Sub

    ''' <summary>
    ''' Each selected row becomes one line of all its sub-item texts, column 0 included, joined by
    ''' commas; for example, cells "1", "35.6", "139.7" become "1,35.6,139.7", and lines are
    ''' separated by the environment newline.
    ''' </summary>
    Public Sub CopySelectedRowsToClipboard(lv As ListView)
        If lv.SelectedItems.Count = 0 Then Return
        Dim clipboardData As New List(Of String)

        For Each lvwItem As ListViewItem In lv.SelectedItems
            Dim rowValues As New List(Of String)
            For Each subItem As ListViewItem.ListViewSubItem In lvwItem.SubItems
                rowValues.Add(subItem.Text)
            Next
            clipboardData.Add(String.Join(",", rowValues)) ' CSV形式に変換
        Next

        ' クリップボードにコピー
        Clipboard.SetText(String.Join(Environment.NewLine, clipboardData))

    End Sub
    ''' <summary>
    ''' Returns the No column of the first row whose text parses as an integer, skipping rows that
    ''' do not, and returns 0 when no row parses.
    ''' </summary>
    Private Function GetFirstDataNo(ByVal lv As ListView) As Integer
        For Each lvwItem As ListViewItem In lv.Items
            Dim v As Integer
            If Integer.TryParse(lvwItem.SubItems(LVW_NO).Text, v) = True Then
                Return v
            End If
        Next
        Return 0
    End Function
    ''' <summary>
    ''' Mirrors GetFirstDataNo by scanning from the last row upward.
    ''' </summary>
    Private Function GetLastDataNo(ByVal lv As ListView) As Integer
        For i As Integer = lv.Items.Count - 1 To 0 Step -1
            Dim v As Integer
            If Integer.TryParse(lv.Items(i).SubItems(LVW_NO).Text, v) = True Then
                Return v
            End If
        Next
        Return 0
    End Function


    Private Sub goOption()
        ' The zone is captured before the dialog opens so that a change can be detected
        ' afterwards.
        Dim old_tz As TimeZoneInfo = Globals.myTimeZone

        ' Option 起動
        If OptionShow() Then
            '----------------------------------------------------
            ' GPXデータのビュー内表示時刻と地図上時刻を更新
            '----------------------------------------------------
            If Not Equals(old_tz, Globals.myTimeZone) Then
                ' Displayed times are redrawn only when the time zone actually changed.
                GpxListViewRegister.RedrawTimesForTimeZone(lvwGpx, Globals.myTimeZone)
            End If

            ' Set slope algo name
            STPOutputSub(GetSlopCalcName(prmSlope.idx))

            ' Update slope 
            DataUpdate(False)

            ' 統計の更新
            ShowStats(True, False)
        End If

    End Sub
    Private Sub OptionToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles mnuFileOption.Click
        If MenuTable.AllowMenu(MENU_TABLE_MAIN, sender, LicenseManager.LICENSE_MODE) = False Then
            Exit Sub
        End If
        goOption()
    End Sub

    ''' <summary>
    ''' Slope is recalculated only while the recalc menu item is checked, and heading only on
    ''' request.
    ''' </summary>
    Public Sub DataUpdate(Optional ByVal UpdateHeading As Boolean = False)
        ' re-calc slope
        If mnuEditReCalc.Checked = True Then
            GpxSlope.AssignSlope(lvwGpx, prmSlope.idx, prmSlope.win_siz, prmSlope.gap, prmSlope.distance, Me, "MAIN", -1)
        End If

        ' re-calc Heading
        If UpdateHeading Then
            GpxFileIO.AssignHeading16(lvwGpx, 0, -1, "MAIN")
        End If

        ' re-calc Map Data
        If MapForm IsNot Nothing AndAlso
            MapForm.MAP_MODE = MAP_MODE_VIEW AndAlso
                MapForm.isShow() Then ' Only Main mode
            ' The map is reloaded only in view mode while it is shown, and the ghost is updated
            ' after the data so it uses the new rows.
            MapForm.ShowGpxData(lvwGpx, True, Nothing, True)
            MapForm.UpdateGhostEx()
        End If
    End Sub

    Public Function OptionShow() As Boolean
        Dim result As Boolean = False   ' Default; Cancel
        ' The street view mode is recorded before the dialog so a change made in it can be
        ' detected.
        Dim secondary_window As Boolean = prmStreetView.mode

        Dim optform As New frmOption()
        optform.MainForm = Me
        Dim DR As DialogResult = optform.ShowDialog(Me)

        If DR = DialogResult.OK Then
            ' On OK, a changed mode is pushed to the walk form only when that form exists and has
            ' not been disposed.
            If secondary_window <> prmStreetView.mode Then
                If walkForm IsNot Nothing AndAlso Not walkForm.IsDisposed Then
                    walkForm.StreetViewMode(prmStreetView.mode)
                End If
            End If
            result = True ' Change: OK
        End If

        Return result
    End Function

    Private Function LoadINI(ByVal iniFMame As String) As UInt32
        Dim Ret As Integer = 0
        DebOut(String.Format("[INI][LOD][{0}]", iniFMame), CM.LVL_DEBUG)

        ' Sums the loaders' return codes; every loader called here returns 0 on completion.
        Ret += LoadFormLayout(iniFMame, Me, lvwGpx, "MAIN")
        Ret += LoadSlope(iniFMame)
        Ret += LoadStats(iniFMame)
        Ret += LoadTimeZone(iniFMame)
        Ret += LoadParam(iniFMame)

        Return Ret
    End Function
    Private Function SaveINI(ByVal iniFMame As String) As UInt32
        ' An empty file name returns 128 without writing anything.
        If iniFMame = "" Then Return 128

        Dim Ret As Integer = 0
        ' The app data folder is created first, so that writes have a directory to go to.
        MakeAppDataFolder()
        ' Form layouts are written only when the INI file already exists; passing flg False also
        ' saves hidden forms, but minimized ones are still skipped.
        Ret += SaveFormLayout(iniFMame, Me, lvwGpx, "MAIN", False)
        Ret += SaveParam(iniFMame)

        Ret += mapForm.SaveParam(iniFMame)
        Ret += SaveFormLayout(iniFMame, MapForm, MapForm.lvwMap, "MAP", False)
        Ret += SaveFormLayout(iniFMame, findgpxForm, Nothing, "FIND", False)
        Ret += SaveFormLayout(iniFMame, walkForm, Nothing, "WALK", False)
        Ret += SaveFormLayout(iniFMame, statsForm, Nothing, "STATS", False)
        statsForm.SaveStatsExtColumns(iniFMame)
        Ret += SaveFormLayout(iniFMame, slopeForm, Nothing, "SLOPE", False)
        Return Ret
    End Function

    Public Function ChkFormVisible(frm As Form) As Boolean
        If (frm.Visible = False) OrElse
            (frm.WindowState = FormWindowState.Minimized) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Missing keys default to position 0,0 and the form's current size.
    ''' </summary>
    Public Function LoadFormLayout(ByVal iniFName As String, ByVal frm As Form, ByVal lvw As ListView, ByVal sname As String) As UInt32
        Dim ini As New iniFile(iniFName)

        Dim secName As String = sname
        If frm IsNot Nothing Then
            Dim left As Integer = ini.ReadValueInt(secName, "left", 0)
            Dim top As Integer = ini.ReadValueInt(secName, "top", 0)
            Dim width As Integer = ini.ReadValueInt(secName, "width", frm.Width)
            Dim height As Integer = ini.ReadValueInt(secName, "height", frm.Height)

            ' Manual start position keeps Windows from overriding these bounds when the form is
            ' shown.
            frm.StartPosition = FormStartPosition.Manual

            frm.SetBounds(left, top, width, height)
        End If
        DebOut(String.Format("[FRM][LOD][{0}][X:{1}[Y:{2}][W:{3}][H:{4}]",
                              sname, frm.Left, frm.Top, frm.Width, frm.Height), CM.LVL_DEBUG)

        If lvw IsNot Nothing Then
            ' Column 0 always gets a fixed width and alignment and is never read from the INI
            ' file.
            lvw.Columns(LVW_CHK).Width = LVW_COL_WIDTH_PHOTOLINK
            lvw.Columns(LVW_CHK).TextAlign = HorizontalAlignment.Left

            For i As Integer = 1 To lvw.Columns.Count - 1
                ' Sensor columns ignore the INI file: the main list gets a fixed sensor width, and
                ' other lists hide them at width 0.
                If IsSensorListView(lvw) AndAlso IsSensorColumn(i) Then
                    If lvw Is Me.lvwGpx Then
                        lvw.Columns(i).Width = LVW_COL_WIDTH_SENSOR
                    Else
                        lvw.Columns(i).Width = 0
                    End If
                Else
                    ' Any other column takes colwidth{i} from the INI file, defaulting to its
                    ' current width.
                    lvw.Columns(i).Width = ini.ReadValueInt(secName, String.Format("colwidth{0}", i), lvw.Columns(i).Width)
                End If
                DebOut(String.Format("[INI][LOD][LVW][{0}][{1}][{2}][{3}][{4}]", sname, lvw.Columns.Count, i, lvw.Columns(i).Text, lvw.Columns(i).Width), CM.LVL_DEBUG)
            Next
            If lvw Is Me.lvwGpx Then
                ' Sensor column visibility is applied on the main list after widths are loaded.
                ApplySensorViewColumns()
            End If
        End If
        Return 0
    End Function
    Private Function SaveFormLayout(ByVal iniFileName As String, ByVal frm As Form, ByVal lvw As ListView, ByVal sname As String, Optional flg As Boolean = True) As UInt32
        If frm Is Nothing Then Return 0

        If File.Exists(iniFileName) = False Then
            Return 0
        End If

        Dim ini As New iniFile(iniFileName)
        Dim secName As String = sname

        ' The visibility check applies only when flg is True.
        If flg = True AndAlso Not ChkFormVisible(frm) Then Return 0
        If frm.WindowState = FormWindowState.Minimized Then Return 0     ' Minimized 時は設定を保存しない
        If frm IsNot Nothing Then
            Dim sz As Size = frm.Size
            ' The walk form reports its size through GetLayoutSize instead of Size.
            If sname = "WALK" Then
                Dim walkForm As frmWalk = TryCast(frm, frmWalk)
                If walkForm IsNot Nothing Then
                    sz = walkForm.GetLayoutSize()
                End If
            End If
            ini.WriteValueInt(secName, "left", frm.Left)
            ini.WriteValueInt(secName, "top", frm.Top)
            ini.WriteValueInt(secName, "width", sz.Width)
            ini.WriteValueInt(secName, "height", sz.Height)
        End If

        If lvw IsNot Nothing Then
            For i As Integer = 1 To lvw.Columns.Count - 1
                ' Sensor columns and column 0 are never saved, which matches what LoadFormLayout
                ' reads.
                If IsSensorListView(lvw) AndAlso IsSensorColumn(i) Then
                    Continue For
                End If
                ini.WriteValueInt(secName, String.Format("colwidth{0}", i), lvw.Columns(i).Width)
                DebOut(String.Format("[INI][WRI][LVW][{0}][{1}][{2}][{3}][{4}]", sname, lvw.Columns.Count, i, lvw.Columns(i).Text, lvw.Columns(i).Width), CM.LVL_DEBUG)
            Next
        End If

        Return 0
    End Function


    Private Function LoadTimeZone(ByVal iniFMame As String) As UInt32
        ' When skipTimeZone is set, the current zone is left as it is.
        If Globals.skipTimeZone = True Then Return 0

        DebOut(String.Format("[INI][LOD][TZ][{0}]", iniFMame), CM.LVL_DEBUG)
        Dim ini As New iniFile(iniFMame)

        Dim sName As String = "TIMEZONE"
        ' A missing key defaults to "Tokyo Standard Time"; FindSystemTimeZoneById throws for an id
        ' that is not installed.
        Dim tzid As String = ini.ReadValueString(sName, "id", "Tokyo Standard Time")
        Globals.myTimeZone = TimeZoneInfo.FindSystemTimeZoneById(tzid)

        Return 0
    End Function

    Private Function LoadSlope(ByVal iniFMame As String) As UInt32
        DebOut(String.Format("[INI][LOD][SLOPE][{0}]", iniFMame), CM.LVL_DEBUG)
        Dim ini As New iniFile(iniFMame)

        Dim sName As String = "SLOPE"
        ' gap and distance are stored in km and scaled to metres in memory, so the default 0.1
        ' becomes 100.
        prmSlope.idx = ini.ReadValueInt(sName, "index", SLOPE_MODE_RAW)
        prmSlope.win_siz = ini.ReadValueInt(sName, "win_siz", SLOPE_SMOOTH_WINDOW)
        prmSlope.gap = ini.ReadValueSingle(sName, "gap", 0.1F)
        prmSlope.distance = ini.ReadValueSingle(sName, "distance", 0.1F)
        ' dist    x1000(m)
        prmSlope.gap *= 1000
        prmSlope.distance *= 1000
        Return 0
    End Function
    Private Function LoadStats(ByVal iniFMame As String) As UInt32
        DebOut(String.Format("[INI][LOD][Stats][{0}]", iniFMame), CM.LVL_DEBUG)
        Dim ini As New iniFile(iniFMame)

        Dim sName As String = "STATS"
        ' Outlier mode defaults to 0 and the zero-exclusion flag to False when the keys are
        ' missing.
        prmStats.OutlierMode = ini.ReadValueInt(sName, "mode", 0)
        prmStats.ExcludeZero = ini.ReadValueBool(sName, "zero", False)

        Return 0
    End Function

    Public Function LoadParam(ByVal iniFName As String) As UInt32
        DebOut(String.Format("[INI][LOD][Param][{0}]", iniFName), CM.LVL_DEBUG)
        Dim ini As New iniFile(iniFName)

        Dim sName As String

        ' StreetView Mode
        sName = "STREETVIEW"
        prmStreetView.mode = ini.ReadValueBool(sName, "mode", False)

        ' Script
        Dim dirName As String = GetAppDataFolder() & "\Script"

        sName = "SCRIPT"
        ScriptDir = ini.ReadValueString(sName, "dir", dirName)

        Return 0
    End Function
    Public Function SaveParam(ByVal iniFName As String) As UInt32
        Dim ini As New iniFile(iniFName)

        ' LoadSlope / LoadStats / LoadTimeZone / LoadParam の逆 (gap, distance は km で保存)
        ini.WriteValueInt("SLOPE", "index", prmSlope.idx)
        ini.WriteValueInt("SLOPE", "win_siz", prmSlope.win_siz)
        ' Converts back to km for storage, so 100 in memory is written as 0.1, the inverse of
        ' LoadSlope.
        ini.WriteValueSingle("SLOPE", "gap", prmSlope.gap / 1000)
        ini.WriteValueSingle("SLOPE", "distance", prmSlope.distance / 1000)
        ini.WriteValueInt("STATS", "mode", prmStats.OutlierMode)
        ini.WriteValueBool("STATS", "zero", prmStats.ExcludeZero)
        ' The time zone is written only when it is not skipped, in step with LoadTimeZone.
        If Not Globals.skipTimeZone Then ini.WriteValueString("TIMEZONE", "id", Globals.myTimeZone.Id)
        ini.WriteValueBool("STREETVIEW", "mode", prmStreetView.mode)
        ini.WriteValueString("SCRIPT", "dir", ScriptDir)

        Return 0
    End Function

    Private Function CheckINIVersion(ByVal iniFMame As String, ByVal chkVer As String) As Boolean
        Dim ini As New iniFile(iniFMame)

        Dim sName As String = "VERSION"
        ' Uses an exact string comparison; a missing key yields "**.**", which fails unless chkVer
        ' is that same literal.
        Dim ret As String = ini.ReadValueString(sName, "version", "**.**")
        DebOut(String.Format("[INI][VER][{0}][{1}])", ret, chkVer), CM.LVL_DEBUG)
        If ret = chkVer Then
            Return True
        End If
        Return False
    End Function
    Private Sub MakeAppDataFolder()
        Dim appdir As String = GetAppDataFolder()
        DebOut(String.Format("[DAT][DIR][{0}]", appdir), CM.LVL_DEBUG)
        ' Folder 作成、既に存在すれば何もしない
        System.IO.Directory.CreateDirectory(appdir)
    End Sub

#End Region

    Private Sub ExitToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles mnuFileExit.Click
        ' Close raises the form's normal closing events.
        Close()
    End Sub
    '=====================================================================================
    ' Marker, Chart
    '=====================================================================================
    Public Sub NoSelectListView()
        ' Clears the cursor markers, refreshes the map control and removes chart cursors, leaving
        ' no position highlighted.
        Call mapForm.cursorOverlay.Markers.Clear()
        Call mapForm.GMC.Refresh()
        Call mapForm.ClearAllChartCursors()
    End Sub

    ' ListView の選択変更イベント
    Private Sub lvwGpx_ItemSelectionChanged(sender As Object, e As ListViewItemSelectionChangedEventArgs) Handles lvwGpx.ItemSelectionChanged
        ' Drag中の連続選択変更による処理停滞を抑制
        If isBSY() Then Return
        ' Deselection events are ignored; only a newly selected item drives syncing.
        If Not e.IsSelected Then Exit Sub

        ' まずは従来通り1件選択（クリックや方向キー等）で追随
        If lvwGpx.SelectedIndices.Count <> 1 Then Exit Sub

        ' Shift / Ctrl / Alt の少なくとも一つが押されていたら大量選択とみなす
        Dim modifiers As Keys = Control.ModifierKeys
        ' A bit test on the modifier flags treats any held Shift, Ctrl or Alt as a bulk selection.
        Dim largeSelection As Boolean = (modifiers And (Keys.Shift Or Keys.Control Or Keys.Alt)) <> 0

        ' LVWにフォーカスがある時の大量選択は追随しない
        If lvwGpx.Focused AndAlso largeSelection Then Exit Sub

        ' ListView選択でマップ同期（地図が表示中なら）
        Dim rowIndex As Integer = e.Item.Index
        ' Rejects an index outside the current rows.
        If rowIndex < 0 OrElse rowIndex >= lvwGpx.Items.Count Then Exit Sub

        ' 統計同期・地図同期（カーソルのみ更新。ChartもOK）
        SyncAllByIndex(rowIndex, SyncSource.LVW_KEY, True)

        ' RowNo を取得してカウンタ更新（↑↓キー）
        Dim rowNo As Integer = rowIndex + 1
        ' The counter is 1-based, so row index 4 is shown as 5.
        mapForm.UpdateListViewCount(rowNo, lvwGpx.Items.Count)

    End Sub

    Public Function GetSelectedNo(ByVal lvw As ListView) As Integer
        ' Returns -1 when nothing is selected or the first selected row's No text is not an
        ' integer.
        If lvw.SelectedItems.Count = 0 Then Return -1

        Dim v As Integer
        If Integer.TryParse(lvw.SelectedItems(0).SubItems(LVW_NO).Text, v) = True Then
            Return v
        End If
        Return -1
    End Function

    Private Sub CopyColumnWidths(ByVal src As ListView, ByVal dst As ListView)
        ' isSyncingColWidth blocks re-entry, so width changes made here do not start another copy.
        If isSyncingColWidth Then Exit Sub

        isSyncingColWidth = True
        Try
            dst.BeginUpdate()
            ' Copies only as many columns as the shorter list has, and sets only widths that
            ' differ.
            For i As Integer = 0 To Math.Min(src.Columns.Count, dst.Columns.Count) - 1
                Dim w As Integer = src.Columns(i).Width
                If dst.Columns(i).Width <> w Then
                    dst.Columns(i).Width = w
                End If
            Next
        Finally
            ' Finally ends the update and clears the flag even if a width assignment throws.
            dst.EndUpdate()
            isSyncingColWidth = False
        End Try
    End Sub

    Private Sub lvwGpx_ColumnWidthChanging(sender As Object, e As ColumnWidthChangingEventArgs)
        If isSyncingColWidth Then Exit Sub
        Dim colIndex As Integer = e.ColumnIndex
    End Sub

    Private Sub lvwGpx_ColumnWidthChanged(sender As Object, e As ColumnWidthChangedEventArgs)
    End Sub

    Private Sub ListViewSelectClear()
        ' Setting busy makes lvwGpx_ItemSelectionChanged return early, so the deselection events
        ' raised while clearing do nothing before the markers and cursors are cleared.
        setBSY()
        lvwGpx.SelectedItems.Clear()
        NoSelectListView()
        rstBSY()
    End Sub

End Class
