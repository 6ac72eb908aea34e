' Handles the main form's GPX file loading, list clearing, row jumping and the fan-out that keeps
' the list, map, chart, HUD, photo preview and Street View on the same track point. Opening goes
' OpenFile to IsGpxFile, then a license-limit check, then GpxFileIO.LoadGpxToListView, then title,
' map and recent-file updates. SyncAllByIndex is the central path: it selects the row, moves or
' centres the map pin, updates chart cursors, HUD, photo and Street View, and a busy flag stops it
' from running again before it finishes. ClearDataCore resets the same targets in a fixed order
' while reporting progress.
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Xml
Imports GMap.NET
Imports GMap.NET.WindowsForms
Imports GMap.NET.WindowsForms.Markers

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    '====================================================================
    ' 1. フォームの内部変数
    '    1.1 コントロール
    '    1.2 フォーム/ダイアログ
    '    1.3 プロパティー
    '====================================================================

#Region "frmMain.variables"

    '------------------------
    ' 1.2 フォーム/ダイアログ
    '------------------------
#Region "I.2  FORM"

    ' 地図

    ' walk

    '---

#End Region


    '-----------------
    '  1.3 プロパティー 
    '-----------------
#Region "I.3 Property"

    '下位フォームへのパラメーター

    '---

#End Region

#End Region

    ''' <summary>
    ''' Every menu handler in this file first asks MenuTable.AllowMenu whether the clicked item is
    ''' permitted under the current license mode, and does nothing when it returns False.
    ''' </summary>
    Private Sub NoSelectToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles mnuEditNoslect.Click
        If MenuTable.AllowMenu(MENU_TABLE_MAIN, sender, LicenseManager.LICENSE_MODE) = False Then Exit Sub
        ListViewSelectClear()
    End Sub

    Private Sub lvw_ColumnWidthChanging(sender As Object, e As ColumnWidthChangingEventArgs) Handles lvwGpx.ColumnWidthChanging

    End Sub

    ''' <summary>
    ''' Mode 3 is used for "open new" and mode 0 for "open add"; OpenFileGpx counts rows already in
    ''' the list toward the license limit only when the mode is 0.
    ''' </summary>
    Private Sub mnuOpenNew_Click(sender As Object, e As EventArgs) Handles mnuFileOpenNew.Click
        If MenuTable.AllowMenu(MENU_TABLE_MAIN, sender, LicenseManager.LICENSE_MODE) = False Then Exit Sub
        '
        OpenFile(3)
    End Sub

    Private Sub mnuOpenAdd_Click(sender As Object, e As EventArgs) Handles mnuFileOpenAdd.Click
        If MenuTable.AllowMenu(MENU_TABLE_MAIN, sender, LicenseManager.LICENSE_MODE) = False Then Exit Sub
        '
        OpenFile(0)
    End Sub



    ''' <summary>
    ''' Shows a multi-select GPX dialog and loads each chosen file in turn through OpenFileGpx,
    ''' passing the 1-based file number and the file total so each load can report which file it is
    ''' on.
    ''' </summary>
    Private Sub OpenFile(mode As Integer)

        ' OpenFileDialogを使用してファイルを選択
        Using openFileDialog As New OpenFileDialog()
            openFileDialog.Title = "Open GPX File"
            openFileDialog.Filter = "GPX files (*.gpx)|*.gpx" 'GPXファイルの選択肢だけを表示
            openFileDialog.Multiselect = True                ' 複数選択可

            STPOutCount(0)

            If openFileDialog.ShowDialog() = DialogResult.OK Then

                Dim files As String() = openFileDialog.FileNames
                Dim n, nn As Integer

                nn = files.Length

                ' Input is blocked under the "OPEN_GPX" key for the whole batch, and the Finally
                ' block always unblocks it, even if a load throws.
                AppInputBlocker.Block("OPEN_GPX", 0)
                Try

                    For n = 1 To nn

                        Dim gpxFilePath As String = files(n - 1)

                        ' Only the first file keeps the caller's mode. Later files are forced to
                        ' mode 0, so with "open new" the first file replaces the list and the rest
                        ' are appended to it.
                        If n > 1 Then

                            mode = 0

                        End If
                        CM.DebOut(String.Format("[FIL][OPE][MNU][{0}]", gpxFilePath), CM.LVL_DEBUG)
                        ' ファイルを開く
                        OpenFileGpx(
                        gpxFilePath,
                        mode,
                        n,
                        nn
                        )

                    Next
                Finally
                    ' === フォーム操作完了 ===
                    AppInputBlocker.Unblock("OPEN_GPX")
                End Try
            End If
        End Using
        ' This runs even when the dialog is cancelled, so the row count display is refreshed
        ' either way.
        OutputlvwCount()
    End Sub
    ''' <summary>
    ''' Loads one GPX file into lvwGpx within the remaining license quota and then refreshes the
    ''' title, the map and the recent-file list. Validation and the quota check run inside a
    ''' progress bracket, and the load runs in a second Try so that any exception becomes an error
    ''' message. The early Returns inside the first Try still reach PROGRESS_END through Finally.
    ''' </summary>
    Public Sub OpenFileGpx(
        gpxFilePath As String,
        mode As Integer,
        nn As Integer,
        mm As Integer
        )

        Dim flgMapOpen As Boolean = True
        Dim strMsk As String = "Initializing GPX File Open"

        ' A negative count skips the limit check. In that case remaining keeps the negative value
        ' and is passed to the loader unchanged.
        Dim cnt As Integer = LicenseManager.GetCount()
        Dim cntlvw As Integer = 0
        Dim remaining As Integer = cnt
        Dim OverLimit As Boolean = False
        Dim LoadedCount As Integer = 0
        CM.DebOut(String.Format("[GPX][LOD][{0}/{1}][File:{2}][Mode:{3}]", nn, mm, gpxFilePath, mode.ToString), CM.LVL_INFO)

        ' === フォーム操作開始 ===
        ProgressHub.PROGRESS_BEGIN(strMsk, False, "MAIN", False)
        Try
            ' === フォーム操作 ===
            If Not IsGpxFile(gpxFilePath) Then
                CM.ErrMsg("Invalid GPX file." & vbCrLf & gpxFilePath, "")
                Return
            End If

            ProgressHub.PROGRESS_UPDATE(80, strMsk, False, "MAIN", False)
            ' When appending, the existing rows use up part of the quota. When replacing, the list
            ' is treated as empty.
            If mode = 0 Then

                cntlvw = lvwGpx.Items.Count

            Else

                cntlvw = 0

            End If
            ' Example: a limit of 1000 with 800 rows already loaded in add mode gives remaining =
            ' 200. With 1000 rows loaded, remaining is 0, so the error is shown and nothing is
            ' loaded.
            If cnt >= 0 Then

                remaining = cnt - cntlvw
                If remaining <= 0 Then
                    CM.ErrMsg("The number of points loaded is limited by your license." & vbCrLf &
                      $"Limit : {cnt} / Current : {cntlvw}", "")
                    Return

                End If

            End If
        Finally
            ' === フォーム操作完了 ===
            ProgressHub.PROGRESS_END(strMsk, False, "MAIN", False)
        End Try

        ' The loader receives the remaining quota and sets OverLimit and LoadedCount, which are
        ' read below to report a truncated load.
        Try
            ' ===　新パイプライン　===
            If GpxFileIO.LoadGpxToListView(
                gpxFilePath,
                Me.lvwGpx,
                Globals.myTimeZone,
                Nothing,
                mode,
                Me,
                nn,
                mm,
                remaining,
                OverLimit,
                LoadedCount
                ) Is Nothing Then

                ' A Nothing result means the loader rejected the file. The method returns before
                ' the title, map and recent-file updates, so a failed file is not added to the
                ' recent list.
                CM.ErrMsg("Failed to load GPX file (invalid or unsupported format)." & vbCrLf & gpxFilePath, "")
                Return

            End If
            ' A partial load is kept. This is only a notice that the quota cut the load short, so
            ' the steps that follow still run.
            If OverLimit Then

                CM.ErrMsg("The number of points loaded is limited by your license." & vbCrLf &
                  $"Limit : {cnt} / Current : {cntlvw} / Loaded : {LoadedCount}", "")
            End If

            ' ==========================================
            ' ファイル名をタイトルバーに表示............
            ' ==========================================
            TITLEMSG.UpdateTitle(GpxMeta.Load.Meta_Name, TitleManager.TITLE_UPDATE, True)
            ' The main title comes from the metadata name of the file just loaded, while the walk
            ' form's title is reset to an empty string.
            walkForm.UpdateTitle("")
            ' ==========================================
            ' 地図表示の更新............................
            ' ==========================================
            If flgMapOpen Then

                ' The track is drawn only while the map window is visible. The ghost setup runs on
                ' every load, so it stays consistent with the new list even when the map is
                ' hidden.
                If isMapFromVisible() Then

                    mapForm.ShowGpxData(lvwGpx, True, AddressOf OnProgressChanged, True)
                End If

                mapForm.SetGhostInz(lvwGpx)

            End If
            ' This is reached only after a successful load. Exceptions go to the Catch and skip
            ' it.
            RecentFileModule.NotifyRecentFileOpened(1, gpxFilePath)

        Catch ex As Exception
            CM.ErrMsg("Failed to load GPX file:" & Environment.NewLine & ex.ToString(), "")
        End Try

    End Sub

    ''' <summary>
    ''' Treats a map form that has not been created the same as a hidden one.
    ''' </summary>
    Private Function isMapFromVisible() As Boolean

        If mapForm Is Nothing Then Return False
        If Not mapForm.Visible Then Return False
        '
        Return True

    End Function
    Private Sub mnuEditClear_Click(sender As Object, e As EventArgs) Handles mnuEditClear.Click

        If MenuTable.AllowMenu(MENU_TABLE_MAIN, sender, LicenseManager.LICENSE_MODE) = False Then Exit Sub
        ' Passing 30 as the starting percentage makes ClearDataCore's progress steps run from 30
        ' to 100.
        ClearData(False, 30, 3, "Clealing GPX List", "MAIN")

    End Sub


    ''' <summary>
    ''' When confirm is True the clear runs at once without asking and without a progress bracket,
    ''' and only when mode is 3. When confirm is False the user is asked through
    ''' ConfirmDialogs.ConfirmClear, and the clear is wrapped in PROGRESS_BEGIN/END only when
    ''' prgText is not empty.
    ''' </summary>
    Public Sub ClearData(Optional confirm As Boolean = False,
                         Optional sp As Integer = 0,
                         Optional mode As Integer = 3,
                         Optional prgText As String = "",
                         Optional tgt As String = "")

        If confirm = True Then

            If mode = 3 Then

                ClearDataCore(sp, prgText, tgt)

            End If

        Else

            ' Declining the dialog leaves all data untouched.
            If ConfirmDialogs.ConfirmClear() Then

                If prgText <> "" Then

                    ProgressHub.PROGRESS_BEGIN(prgText, False, tgt, False)

                End If

                ClearDataCore(sp, prgText, tgt)

                ' ===終了===
                If prgText <> "" Then

                    ProgressHub.PROGRESS_END(prgText, False, tgt, False)

                End If

            End If

        End If

    End Sub
    ''' <summary>
    ''' Resets every view of the loaded track, in order: title, list rows, master/view row
    ''' collections, statistics, map, loaded metadata, walk faces, photo links, interpolation view,
    ''' ghost and slope chart. Progress advances from sp in steps of 10, so sp = 30 reports 30, 40
    ''' and so on up to 100. The list is emptied before the statistics are rebuilt and the photo
    ''' links are cleared, so both work on an empty list.
    ''' </summary>
    Private Sub ClearDataCore(
        sp As Integer,
        prgText As String,
        tgt As String
    )

        ' ==========================================
        ' タイトルバー文字列のクリア................
        ' ==========================================
        TITLEMSG.UpdateTitle("", TitleManager.TITLE_UPDATE, False)
        If prgText <> "" Then

            ProgressHub.PROGRESS_UPDATE(sp, prgText, False, "MAIN", False)

        End If
        ' ==========================================
        ' ListViewのクリア..........................
        ' ==========================================
        lvwGpx.Items.Clear()
        ' ==========================================
        ' メタデータの初期化........................
        '===========================================
        MasterRows.Clear()
        ' The master and view row collections are cleared along with the list rows, so no stale
        ' rows survive into the next load.
        ViewRows.Clear()

        OutputlvwCount()

        If prgText <> "" Then

            ProgressHub.PROGRESS_UPDATE(sp + 10, prgText, False, "MAIN", False)

        End If
        ' =============================================
        ' 統計情報の初期化............................
        ' =============================================
        statsForm.BuildStats_ALL(lvwGpx)

        If prgText <> "" Then

            ProgressHub.PROGRESS_UPDATE(sp + 20, prgText, False, "MAIN", False)

        End If
        ' =============================================
        ' MAPのクリア.................................
        ' =============================================
        Dim flgMarker As Boolean = (mapForm.MAP_MODE = MAP_MODE_VIEW)
        ' Markers are included in the map clear only when the map is in view mode.
        mapForm.MapClearAll(flgMarker)
        mapForm.UpdateHeadingUpControl()

        If prgText <> "" Then

            ProgressHub.PROGRESS_UPDATE(sp + 30, prgText, False, "MAIN", False)

        End If
        '
        GpxFileIO.ClearLoadedMeta()
        '
        If prgText <> "" Then

            ProgressHub.PROGRESS_UPDATE(sp + 40, prgText, False, "MAIN", False)

        End If
        '
        walkForm.ClearFace(0)
        ' Both faces, 0 and 1, are cleared so that neither keeps a point from the old track.
        walkForm.ClearFace(1)
        '

        If prgText <> "" Then

            ProgressHub.PROGRESS_UPDATE(sp + 50, prgText, False, "MAIN", False)

        End If
        ' =============================================
        ' PHOTO関連のクリア...........................
        ' =============================================
        PhotoGpxModule.ClearAllPhotoLinks(lvwGpx, mapForm)
        '
        If prgText <> "" Then

            ProgressHub.PROGRESS_UPDATE(sp + 60, prgText, False, "MAIN", False)

        End If
        ' =============================================
        ' VIEW関連のクリア............................
        ' =============================================
        ViewInterpolationOff(True)
        '
        mapForm.ClearGhost(lvwGpx)
        ' ==========================================================
        ' チャートのクリア..........................................
        ' ==========================================================
        If Not slopeForm Is Nothing Then
            ' The slope chart is only hidden, so the form instance is kept for later use.
            slopeForm.Hide()
        End If

        If prgText <> "" Then

            ProgressHub.PROGRESS_UPDATE(sp + 70, prgText, False, "MAIN", False)

        End If

    End Sub


    Private Sub WalkToolStripMenuItem_Click(sender As Object, e As EventArgs)
        WalkGpxTurbo(1, 20)
        '
    End Sub

#Region "++"

    ''' <summary>
    ''' Escape presses and releases are forwarded to EscapeKeyManager as separate down and up
    ''' notifications.
    ''' </summary>
    Private Sub frmMain_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown

        If e.KeyCode = Keys.Escape Then

            EscapeKeyManager.NotifyEscapeKeyDown()

        End If

    End Sub

    Private Sub frmMain_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp

        If e.KeyCode = Keys.Escape Then

            EscapeKeyManager.NotifyEscapeKeyUp()

        End If

    End Sub

#End Region

    Private Sub mnuMainEditJump_Click(sender As Object, e As EventArgs) Handles mnuEditJump.Click

    End Sub

    ''' <summary>
    ''' 入力した行番号にジャンプ
    ''' </summary>
    Public Sub JumpToRowWithInput(lv As ListView)

        ' The input range is 1 to Items.Count, so JumpToRowNumber always receives a valid 1-based row
        ' number.
        If lv Is Nothing OrElse lv.Items.Count = 0 Then

            MessageBox.Show("List is empty.", "Go To",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Information)
            Return

        End If

        ' The prompt shows the same 1 to Count range that is given to the input dialog.
        Dim _input = frmInput.InputInteger(
            "Go To",
            "Enter row number (1 to " & lv.Items.Count.ToString() & "):",
            1,
            lv.Items.Count,
            1,
            1,
            "")

        If _input.IsOk Then

            JumpToRowNumber(lv, _input.Value, True)
        Else
            Return  ' キャンセルされたら処理終了

        End If

    End Sub

    ''' <summary>
    ''' Asks for a distance in km from the start of the track and jumps to the row whose cumulative
    ''' Distance is closest to it.
    ''' </summary>
    Public Sub JumpToDistanceFromStartWithInput(lv As ListView)
        If lv Is Nothing OrElse lv.Items.Count = 0 Then

            MessageBox.Show(
            "List is empty.",
            "Go To Distance",
            MessageBoxButtons.OK,
            MessageBoxIcon.Information)
            Return

        End If

        ' The total is taken as the Distance of the last row that has a T_GPX_LISTITEM tag, so
        ' Distance is read as cumulative metres from the start.
        Dim totalDistanceMeter As Double =
        GetTotalDistanceFromListView(lv)

        ' Covers both cases: no tagged rows (-1) and a track whose final cumulative distance is
        ' zero.
        If totalDistanceMeter <= 0 Then

            MessageBox.Show(
            "No distance data.",
            "Go To Distance",
            MessageBoxButtons.OK,
            MessageBoxIcon.Information)
            Return

        End If

        ' Example: a last-row Distance of 12345 m gives a 12.345 km upper bound for the input.
        Dim totalKm As Decimal =
        CDec(totalDistanceMeter / 1000.0)

        Dim _input = frmInput.InputDecimal(
        "Go To Distance",
        "Enter distance from start",
        0D,
        totalKm,
        3,
        0D,
        0.001D,
        "km")

        If Not _input.IsOk Then Return

        ' The km input is converted back to metres because the tags' Distance values are in
        ' metres.
        Dim targetDistanceMeter As Double =
        CDbl(_input.Value) * 1000.0

        Dim index As Integer =
        FindNearestDistanceIndex(
            lv,
            targetDistanceMeter)

        ' A result of -1 occurs only when no row carries a T_GPX_LISTITEM tag.
        If index < 0 Then

            MessageBox.Show(
            "No distance data.",
            "Go To Distance",
            MessageBoxButtons.OK,
            MessageBoxIcon.Information)
            Return

        End If

        ' 行ジャンプ
        JumpToRowNumber(lv, index + 1, True)


    End Sub

    ''' <summary>
    ''' Works like the from-start jump, but the input is measured back from the end of the track.
    ''' </summary>
    Public Sub JumpToDistanceToGoalWithInput(lv As ListView)

        If lv Is Nothing OrElse lv.Items.Count = 0 Then

            MessageBox.Show(
        "List is empty.",
        "Go To Distance",
        MessageBoxButtons.OK,
        MessageBoxIcon.Information)
            Return

        End If

        Dim totalDistanceMeter As Double =
        GetTotalDistanceFromListView(lv)

        If totalDistanceMeter <= 0 Then

            MessageBox.Show(
            "No distance data.",
            "Go To Distance",
            MessageBoxButtons.OK,
            MessageBoxIcon.Information)
            Return

        End If

        Dim totalKm As Decimal =
        CDec(totalDistanceMeter / 1000.0)

        Dim _input = frmInput.InputDecimal(
        "Go To Distance",
        "Enter distance to end",
        0D,
        totalKm,
        3,
        0D,
        0.001D,
        "km")

        If Not _input.IsOk Then Return

        ' Example: with a total of 12500 m and an input of 2 km, the target is 12500 - 2000 =
        ' 10500 m from the start.
        Dim targetDistanceMeter As Double =
        totalDistanceMeter -
        CDbl(_input.Value) * 1000.0

        Dim index As Integer =
        FindNearestDistanceIndex(
            lv,
            targetDistanceMeter)

        If index < 0 Then

            MessageBox.Show(
            "No distance data.",
            "Go To Distance",
            MessageBoxButtons.OK,
            MessageBoxIcon.Information)
            Return

        End If

        JumpToRowNumber(lv, index + 1, True)

    End Sub

    ''' <summary>
    ''' Scans from the last row backward and returns the first tagged row's Distance. Rows whose tag
    ''' is not a T_GPX_LISTITEM are skipped. Returns -1 for a null or empty list, or when no row is
    ''' tagged.
    ''' </summary>
    Private Function GetTotalDistanceFromListView(
    lv As ListView
) As Double

        If lv Is Nothing OrElse lv.Items.Count = 0 Then
            Return -1
        End If

        For rowIndex As Integer =
        lv.Items.Count - 1 To 0 Step -1

            Dim data =
            TryCast(
                lv.Items(rowIndex).Tag,
                frmMain.T_GPX_LISTITEM)

            If data IsNot Nothing Then

                Return data.Distance

            End If

        Next

        Return -1

    End Function


    ''' <summary>
    ''' Linear search over all rows for the smallest absolute difference between a row's Distance
    ''' and the target. Untagged rows are skipped. The result is a 0-based index, or -1 when nothing
    ''' matches.
    ''' </summary>
    Private Function FindNearestDistanceIndex(
    lv As ListView,
    targetDistance As Double
) As Integer

        If lv Is Nothing OrElse
       lv.Items.Count = 0 Then

            Return -1
        End If

        Dim bestIndex As Integer = -1
        Dim bestDiff As Double = Double.MaxValue

        For rowIndex As Integer = 0 To lv.Items.Count - 1

            Dim data =
            TryCast(
                lv.Items(rowIndex).Tag,
                frmMain.T_GPX_LISTITEM)

            If data Is Nothing Then Continue For

            Dim currentDistance As Double =
            data.Distance

            Dim diff As Double =
            Math.Abs(currentDistance - targetDistance)

            ' The strict less-than keeps the first row on a tie. For example, with Distances 100
            ' and 200 and a target of 150, row 0 is returned.
            If diff < bestDiff Then
                bestDiff = diff
                bestIndex = rowIndex
            End If

        Next

        Return bestIndex

    End Function
    ''' <summary>
    ''' 行番号でジャンプ
    ''' </summary>
    Public Sub JumpToRowNumber(
        lvw As ListView,
        no As Integer,
        Optional flgShow As Boolean = True)

        ' The caller passes a 1-based row number, which must be between 1 and Items.Count, because
        ' the Items indexer throws for anything outside that range.
        Dim index As Integer = no - 1
        Dim item As ListViewItem = lvw.Items(index)

        If flgShow Then

            ' The existing selection is cleared first, so only the target row ends up selected.
            lvw.SelectedItems.Clear()

            item.Selected = True
            item.Focused = True

            ' Scrolls the list so the selected row is on screen, then gives the list focus so
            ' keyboard navigation continues from that row.
            lvw.EnsureVisible(index)

            lvw.Focus()
        End If

    End Sub

    ''' <summary>
    ''' SaveFile gets 0 from the save-all menu and 1 from the save-selection menu.
    ''' </summary>
    Private Sub AllToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles mnuFileSaveAll.Click
        If MenuTable.AllowMenu(MENU_TABLE_MAIN, sender, LicenseManager.LICENSE_MODE) = False Then Exit Sub
        SaveFile(0)
    End Sub

    Private Sub SelectToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles mnuFileSaveSelect.Click
        If MenuTable.AllowMenu(MENU_TABLE_MAIN, sender, LicenseManager.LICENSE_MODE) = False Then Exit Sub
        SaveFile(1)
    End Sub

    Private Sub SearchToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles menuEditFind.Click
        If MenuTable.AllowMenu(MENU_TABLE_MAIN, sender, LicenseManager.LICENSE_MODE) = False Then Exit Sub
        findgpxForm.Show()

    End Sub

    ''' <summary>
    ''' Cheap checks come first: the path is not empty, the file exists, and it has a .gpx
    ''' extension. Then only the XML root element is read. Any read or parse exception makes the
    ''' result False.
    ''' </summary>
    Private Function IsGpxFile(path As String) As Boolean

        If String.IsNullOrEmpty(path) Then Return False
        If Not File.Exists(path) Then Return False

        ' 1) 強制簡易判定（中身を解析しない）
        If Not path.EndsWith(".gpx", StringComparison.OrdinalIgnoreCase) Then

            Return False

        End If

        ' 2) 軽量で安全な XML ルート確認
        Try
            ' DTD processing is prohibited and no resolver is set, so the XML reader never loads
            ' external entities. Comments, processing instructions and whitespace are skipped.
            Dim settings As New XmlReaderSettings() With {
            .DtdProcessing = DtdProcessing.Prohibit,
            .XmlResolver = Nothing,
            .IgnoreComments = True,
            .IgnoreProcessingInstructions = True,
            .IgnoreWhitespace = True
        }

            Using xr = XmlReader.Create(path, settings)
                If xr.Read() Then
                    ' MoveToContent moves past the XML declaration to the first element, which is
                    ' the root.
                    xr.MoveToContent()
                    ' LocalName ignores any namespace prefix, so a prefixed gpx root also passes,
                    ' and the comparison ignores case.
                    If xr.NodeType = XmlNodeType.Element AndAlso
                   String.Equals(xr.LocalName, "gpx", StringComparison.OrdinalIgnoreCase) Then
                        Return True
                    End If
                End If
            End Using

        Catch ex As Exception
        End Try

        ' This is reached when the root is not gpx, when the file is not well-formed XML, or when
        ' it cannot be opened.
        Return False
    End Function

    ''' <summary>
    ''' Progress callback used by other forms, such as the map's ShowGpxData. Only the "MAIN" target
    ''' is handled. Calls from other threads are queued onto the UI thread with BeginInvoke, which
    ''' does not wait for the update to run.
    ''' </summary>
    Friend Sub OnProgressChanged(percent As Integer, message As String, flgDoEvents As Boolean, tgt As String)
        If tgt = "MAIN" Then

            If Me.InvokeRequired Then

                Me.BeginInvoke(Sub() UpdateProgress(percent, message, flgDoEvents))

            Else

                UpdateProgress(percent, message, flgDoEvents)

            End If

        End If

    End Sub

    Private Sub UpdateProgress(percent As Integer, message As String, flgDoEvents As Boolean)

        ' Once the form is closing, progress updates are dropped so they do not touch controls
        ' that are being torn down.
        If ClosingNow Then Return

        UpdateMsg(message & " ")
        ProgressBarUpdate(percent)

        ' DoEvents lets the message and the bar repaint while a long operation blocks the UI
        ' thread.
        If flgDoEvents Then

            ' 無限待機系ダイアログを表示中の場合にも備えて
            Application.DoEvents()

        End If
    End Sub

#Region "_____WALK"

    Private Sub EditToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles tsmEditNow.Click
        EditOne()

    End Sub

    Public Sub EditOne()
        ' Switches the map into edit-one mode through MapAction.
        MapAction(MAP_MODE_EDITONE, 1, True)

    End Sub


    Private Sub StreetViewToolStripMenuItem_Click(sender As Object, e As EventArgs)

    End Sub

    ''' <summary>
    ''' Moves every view to the given 0-based row. source decides which parts run: PINONLY skips the
    ''' list selection, the chart, HUD, photo and Street View steps, and list-originated sources do
    ''' not reselect the row. setPin chooses between placing the cursor marker and only centring the
    ''' map. Each stage's time is logged through LapStopwatch.
    ''' </summary>
    Public Sub SyncAllByIndex(index As Integer, source As SyncSource, Optional setPin As Boolean = True)

        ' Re-entrancy guard: while a sync is still running, a new request is logged and dropped
        ' instead of queued.
        If isBSY() Then

            CM.DebOut(
            String.Format(
                "[BSY]★☆★[{0}][IDX:{1}][SRC:{2}][PIN:{3}]",
                bsySync,
                index,
                source,
                setPin),
                CM.LVL_DEBUG)
            Return

        End If


        ' An index outside the list is ignored quietly, before any blocking or busy flag is set.
        If index < 0 OrElse
           index >= lvwGpx.Items.Count Then

            Return

        End If

        Dim selectedCount As Integer =
        lvwGpx.SelectedItems.Count

        Dim flgMultiSelect As Boolean =
        lvwGpx.MultiSelect AndAlso
        lvwGpx.SelectedIndices.Count >= 2


        CM.DebOut(
        $"[SYN][IDX:{index.ToString}][SRC:{source.ToString}][PIN:{setPin.ToString}][SEL:{selectedCount.ToString}][MLT:{flgMultiSelect.ToString}]",
        CM.LVL_DEBUG)

        ' The input block, stopwatch and busy flag are set together here, and the outer Finally
        ' always releases them, including after an Exit Try.
        AppInputBlocker.Block("SYNC", 0)
        LapStopwatch.SW_BEGIN("SYNC*")
        setBSY()


        Try

            ' The pin-only path leaves the list selection as it is.
            If source <> SyncSource.PINONLY Then

                ' When the sync came from the list's own keyboard or mouse action, the row is
                ' already selected, so reselecting it is skipped.
                If source <> SyncSource.LVW_KEYBOARD_CURSOR AndAlso
                   source <> SyncSource.LVW_MOUSE Then
                    '--------------------------------------------------
                    ' LVW選択
                    '--------------------------------------------------

                    ' 大量処理モード時は抑制する
                    If Not walkForm.chkWalkBoost.Checked Then

                        ' In walk boost mode, BeginUpdate/EndUpdate and Refresh are skipped to cut
                        ' redraw cost during fast stepping.
                        lvwGpx.BeginUpdate()

                    End If

                    lvwGpx.SelectedItems.Clear()

                    lvwGpx.Items(index).Selected = True
                    lvwGpx.Items(index).Focused = True

                    Dim idxCount As Integer =
                    ListViewBoost.GetCountPerPage(
                        lvwGpx)

                    ' Example: 30 visible rows give step1 = 10, and 4 visible rows give max(2, 1)
                    ' = 2.
                    Dim step1 As Integer =
                    Math.Max(2, idxCount \ 3)


                    ' Scrolls the selected row into view using a jump size of about a third of a
                    ' page.
                    ListViewBoost.MoveSelectSmart(lvwGpx, index, False, step1)


                    If Not walkForm.chkWalkBoost.Checked Then

                        lvwGpx.EndUpdate()

                    End If

                    ' 大量処理モード時は抑制する
                    If Not walkForm.chkWalkBoost.Checked Then

                        lvwGpx.Refresh()


                    End If

                End If

                LapStopwatch.SW_LAP("LVW  ")
            End If

            '--------------------------------------------------
            ' MAP選択（GMAP時のみ）
            '--------------------------------------------------
            If mapForm.MAP_MODE = MAP_MODE_VIEW AndAlso
               isMapView() Then

                ' The map marker is matched by the uid of this row, not just by its index.
                Dim targetUid As String =
                    mapForm.GetUidByIndex(index)

                Dim oldHold As Boolean = mapForm.GMC.HoldInvalidation
                ' Holding invalidation while centring batches the map redraws into a single
                ' refresh. This only happens when map centring is enabled and no ghost is active.
                Dim shouldHold As Boolean = prmMapCenter AndAlso
                                        Not GhostMapModule.HasGhost()


                ' The hold is applied only if it was not already on, so an outer hold set by a
                ' caller is left for that caller to release.
                If shouldHold AndAlso Not oldHold Then
                    mapForm.GMC.HoldInvalidation = True
                End If

                Try
                    ' Sets the map bearing first. The returned flag says whether a heading is in
                    ' effect, which decides the directional pin and whether the marker move is
                    ' allowed.
                    Dim directionEnabled As Boolean = UpdateMapViewHeading(index)

                    If setPin Then
                        Dim directionBmp As Bitmap = Nothing
                        If directionEnabled Then
                            directionBmp = MapMarkerManager.GetCurrentPinBitmapByDirIndex(
                            mapForm.txtPinCursor.Text,
                            0,
                            True)
                        End If

                        ' With a heading in effect, the marker call does not move the map. The map
                        ' is recentred below only if the marker has left the visible area.
                        Dim shouldMove As Boolean = Not shouldHold
                        If directionEnabled Then
                            shouldMove = False
                        End If

                        mapForm.CPM.SetCursorMarkerEX(index,
                                            mapForm.cursorOverlay,
                                            -1,
                                            shouldMove,
                                            True,
                                            directionBmp,
                                            Nothing,
                                            MapMarkerManager.MARKER_ID_CURSOR,
                                            targetUid,
                                            Double.NaN,
                                            Double.NaN)

                        ' The last marker in the cursor overlay is taken as the cursor just
                        ' placed, and the map is recentred only when the rotated view no longer
                        ' shows it.
                        If directionEnabled AndAlso Not shouldHold AndAlso mapForm.cursorOverlay.Markers.Count > 0 Then
                            Dim marker As GMapMarker = mapForm.cursorOverlay.Markers(mapForm.cursorOverlay.Markers.Count - 1)
                            If Not IsMapMarkerVisibleOnScreen(marker) Then
                                mapForm.CenterMapByIndex(index, -1, False, 0)
                            End If
                        End If
                    Else
                        ' Without a pin, the map is centred on the point unless a hold is in
                        ' effect. In that case the centring below is used instead.
                        If Not shouldHold Then mapForm.CenterMapByIndex(index, -1, True, 0)
                    End If

                    ' Under a hold, the map is always centred, with the redraw deferred to the
                    ' refresh in Finally.
                    If shouldHold Then
                        mapForm.CenterMapByIndex(index, -1, False, 0)
                    End If

                    ' The ghost overlay follows the same index, using the ghost pin slider value
                    ' and the track and marker checkboxes.
                    GhostMapModule.UpdateGhost(
                    mapForm,
                    index,
                    mapForm.ghostOverlay,
                    mapForm.tbrGhostPin.Value,
                    mapForm.chkGhostTrack.Checked,
                    mapForm.chkGhostMarker.Checked
                    )
                Finally
                    ' Only a hold this call set is released. The refresh then draws everything
                    ' that was deferred.
                    If shouldHold AndAlso Not oldHold Then
                        mapForm.GMC.HoldInvalidation = False
                        mapForm.GMC.Refresh()
                    End If
                End Try

                ' Exit Try leaves the outer Try, so the Finally still clears the busy flag and the
                ' input block.
                If source = SyncSource.PINONLY Then
                    Exit Try
                End If

                LapStopwatch.SW_LAP("MAP  ")
                '--------------------------------------------------
                ' Chart カーソル反映
                '--------------------------------------------------
                mapForm.ShowChartCursorsByIndex(index, mapForm.chkGhostOnChart.Checked)
                LapStopwatch.SW_LAP("CHART")
                '--------------------------------------------------
                ' 地図上にHUD
                '--------------------------------------------------
                mapForm.UpdateHUD(lvwGpx.SelectedItems(0))
                LapStopwatch.SW_LAP("HUD  ")
                '--------------------------------------------------
                ' 写真のプレビュー表示
                '--------------------------------------------------
                If PhotoPreviewController.ShowPhotoPreviewOnMap(index, lvwGpx, Me, Globals.exiftoolPath) Then
                    ' When a photo preview is shown, the walk form is asked to delay its next
                    ' photo handling.
                    walkForm.RequestPhotoDelay()
                End If
                LapStopwatch.SW_LAP("PHOTO")
            End If

            ' This catches the pin-only case when the map step above did not run.
            If source = SyncSource.PINONLY Then
                Exit Try
            End If

            '--------------------------------------------------
            ' Street View同期
            '--------------------------------------------------
            If walkForm.Disp() Then
                ' Street View is synced only while the walk form is showing.
                walkForm.StreetViewIndex(index, True, False)

            End If

            LapStopwatch.SW_LAP("SVIEW")

        Finally

            ' === フォーム操作完了 ===
            rstBSY()
            ' The stopwatch is ended after the busy flag is cleared, so the logged total covers
            ' the whole sync.
            LapStopwatch.SW_END("*SYNC")
            AppInputBlocker.Unblock("SYNC")

        End Try

    End Sub

    ''' <summary>
    ''' 地図戻り角度　LvwのSelectedIndices(0)値を採用する
    ''' </summary>
    ''' <param name="index">Markerindex</param>
    Public Function UpdateMapViewHeading(index As Integer) As Boolean

        ' Turns the map to a heading when the map is in view mode, no ghost is active, heading-up
        ' is checked and the walk form exists. Otherwise the bearing falls through as 0. Returns
        ' True only when a heading was actually set.
        If mapForm Is Nothing OrElse mapForm.IsDisposed Then Return False

        Dim frameBearing As Single = 0.0F
        Dim directionEnabled As Boolean = False

        ' The heading comes either from the track geometry (flgHeadingUpCalc) or from the Street
        ' View heading that the walk form reports for this index.
        If mapForm.MAP_MODE = MAP_MODE_VIEW AndAlso
       Not GhostMapModule.HasGhost() AndAlso
       mapForm.chkMapViewHeadingUp.Checked AndAlso
       walkForm IsNot Nothing AndAlso
       Not walkForm.IsDisposed Then

            Dim directionDegrees As Double = 0

            If Globals.flgHeadingUpCalc Then
                ' Direction は、GPX のトラックポイント間の到着方位 から求める
                ' 軌跡中にいる時点の角度を優先する
                ' 最終ポジションに来た際は到着方向を採用

                Dim gp_cur As T_GPX_LISTITEM = Nothing
                Dim gp_next As T_GPX_LISTITEM = Nothing

                ' The bearing from this point to the next one is computed only when a next row
                ' exists and both rows are tagged. Otherwise directionDegrees stays 0, but it
                ' still counts as enabled.
                If index >= 0 AndAlso index < lvwGpx.Items.Count Then
                    If index < lvwGpx.Items.Count - 1 Then
                        gp_cur = TryCast(lvwGpx.Items(index).Tag, T_GPX_LISTITEM)
                        gp_next = TryCast(lvwGpx.Items(index + 1).Tag, T_GPX_LISTITEM)
                        If gp_cur IsNot Nothing AndAlso gp_next IsNot Nothing Then
                            directionDegrees = CursorPinManager.BearingDegrees(gp_cur.Latitude, gp_cur.Longitude, gp_next.Latitude, gp_next.Longitude)
                        End If
                    End If
                    ' Street View の Reverse を読む
                    If walkForm.chkWalkSTVReverse.Checked Then
                        ' Reverse flips the heading. For example, 270 becomes (270 + 180) Mod 360
                        ' = 90.
                        directionDegrees = (directionDegrees + 180) Mod 360
                    End If

                    frameBearing = CSng(directionDegrees)
                    directionEnabled = True
                End If

            Else
                ' ストリートビュー上の角度を使用する
                If walkForm.GetStreetViewHeading(index, directionDegrees) Then

                    ' 見つかった場合のみフレームの方角を更新
                    frameBearing = CSng(directionDegrees)
                    directionEnabled = True
                End If

            End If

        End If

        ' This is written whenever the value differs, so when heading-up does not apply the map is
        ' turned back to 0.
        If mapForm.GMC.Bearing <> frameBearing Then

            mapForm.GMC.Bearing = frameBearing

        End If

        Return directionEnabled

    End Function



    ''' <summary>
    ''' Decides whether a marker is inside the map's client area as drawn. With a rotated map, the
    ''' local point is rotated by minus the bearing around the client centre before the bounds test.
    ''' A null marker, a disposed form or an empty client area gives False.
    ''' </summary>
    Private Function IsMapMarkerVisibleOnScreen(marker As GMapMarker) As Boolean
        If mapForm Is Nothing OrElse mapForm.IsDisposed Then
            Return False
        End If

        If marker Is Nothing Then
            Return False
        End If

        If mapForm.GMC.ClientSize.Width <= 0 OrElse mapForm.GMC.ClientSize.Height <= 0 Then
            Return False
        End If

        Dim localPos As GPoint = mapForm.GMC.FromLatLngToLocal(marker.Position)
        Dim point() As PointF = {New PointF(CSng(localPos.X), CSng(localPos.Y))}

        ' The rotation is skipped at bearing 0, where local coordinates already match the screen.
        If mapForm.GMC.Bearing <> 0F Then
            Dim center As New PointF(CSng(mapForm.GMC.ClientSize.Width) / 2F,
                                     CSng(mapForm.GMC.ClientSize.Height) / 2F)

            Using matrix As New Matrix()
                matrix.RotateAt(-mapForm.GMC.Bearing, center)
                matrix.TransformPoints(point)
            End Using
        End If

        Dim screenPoint As Point = Drawing.Point.Round(point(0))

        ' The point is rounded to whole pixels before the rectangle test.
        Return mapForm.GMC.ClientRectangle.Contains(screenPoint)
    End Function


    ''' <summary>
    ''' 地図オーバーレイ表示中かどうか
    ''' </summary>
    Public Function isMapView() As Boolean
        ' Unlike isMapFromVisible, this also treats a disposed map form as not visible.
        If mapForm IsNot Nothing AndAlso Not mapForm.IsDisposed Then
            Return mapForm.Visible
        End If
        Return False
    End Function

    ''' <summary>
    ''' Finds a photo linked to the row by using the item's Name as the uid in PointToPhotoMap, and
    ''' bounds-checks the photo index against PhotoList. It only writes a debug line with the
    ''' photo's file path.
    ''' </summary>
    Private Sub ShowLinkedPhotoIfExists(index As Integer)

        If index < 0 OrElse index >= lvwGpx.Items.Count Then Return

        Dim uid As String = lvwGpx.Items(index).Name
        If String.IsNullOrEmpty(uid) Then Return

        ' UID→写真インデックス逆引き
        If PhotoGpxModule.PointToPhotoMap.ContainsKey(uid) Then
            Dim photoIndex As Integer = PhotoGpxModule.PointToPhotoMap(uid)
            If photoIndex >= 0 AndAlso photoIndex < PhotoGpxModule.PhotoList.Count Then
                Dim photo As PhotoGpxModule.T_PHOTO_META = PhotoGpxModule.PhotoList(photoIndex)

                CM.DebOut($"[PHT][VIW][UID={uid}][INDEX={index}][FILE={photo.FilePath}]", CM.LVL_DEBUG)

            End If
        End If
    End Sub

    ''' <summary>
    ''' Shows a hidden form or brings a visible one to the front. A null or disposed form is logged
    ''' and ignored.
    ''' </summary>
    Private Sub formActive(frm As Form)

        If frm Is Nothing OrElse frm.IsDisposed() Then
            CM.DebOut(String.Format("[ERR][FRM][ACT][FRM:{0}]", If(frm Is Nothing, "", frm.Text)), CM.LVL_DEBUG)
            Return
        End If

        If Not frm.Visible() Then

            frm.Show()

        Else

            frm.BringToFront()

        End If
    End Sub

#End Region

    ''' <summary>
    ''' Shows the walk form the first time, or activates it if it is already shown, then marks the
    ''' walk menu item as checked.
    ''' </summary>
    Public Sub ShowWalk()

        If walkForm.isShow = False Then

            walkForm.Show()

        Else

            walkForm.Activate()

        End If
        mnuMapWalk.Checked = True

    End Sub

    ''' <summary>
    ''' The Street View mode is set before the form is shown and before the list is pushed to it, so
    ''' the data is loaded under the selected mode.
    ''' </summary>
    Private Sub goWalk()
        walkForm.StreetViewMode(prmStreetView.mode)
        ShowWalk()
        ListView2StreetView(lvwGpx, prmStreetView.mode, False)

    End Sub

    Private Sub StreetViewToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles mnuMapWalk.Click
        If MenuTable.AllowMenu(MENU_TABLE_MAIN, sender, LicenseManager.LICENSE_MODE) = False Then Exit Sub
        goWalk()

    End Sub

    Private Sub WalkToolStripMenuItem1_Click(sender As Object, e As EventArgs)
        WalkGpxTurbo(1, 20)

    End Sub

    Private Sub OpenToolStripMenuItem_Click(sender As Object, e As EventArgs)
        walkForm.Show()

    End Sub

    Private Sub StatsToolStripMenuItem_Click(sender As Object, e As EventArgs)
        statsForm.Show()
    End Sub

    Private Sub StatisticsInformationToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles mnuMapStats.Click

        If MenuTable.AllowMenu(MENU_TABLE_MAIN, sender, LicenseManager.LICENSE_MODE) = False Then Exit Sub

        ' The menu item acts as a toggle: if it is checked the stats form is closed, otherwise the
        ' stats are computed and shown.
        If mnuMapStats.Checked = True Then

            statsForm.Close()

        Else

            ShowStats(True, True)

        End If

    End Sub

    ''' <summary>
    ''' Computes and/or shows statistics. While the walk form is showing and a row is selected, the
    ''' walk statistics for the first selected row are used and the list-based calculation is
    ''' skipped.
    ''' </summary>
    Public Sub ShowStats(flgCalc As Boolean, flgShow As Boolean)

        'walk表示中はWalkデータ採用
        If walkForm IsNot Nothing AndAlso
           Not walkForm.IsDisposed AndAlso
           walkForm.isShow AndAlso
           lvwGpx.SelectedItems.Count > 0 Then

            walkForm.UpdateWalkStats(lvwGpx.SelectedItems(0).Index, True)
            flgCalc = False

        End If

        If flgCalc Then

            ' Fewer than two selected rows gives statistics for the whole list. Two or more gives
            ' statistics for the selection only.
            If lvwGpx.SelectedItems.Count < 2 Then

                statsForm.BuildStats_ALL(lvwGpx)

            Else

                statsForm.BuildStats_BySelection(lvwGpx)

            End If

        End If

        If flgShow Then

            If statsForm.isShow = False Then

                statsForm.Show()

            Else

                statsForm.Activate()

            End If
            mnuMapStats.Checked = True

        End If
    End Sub

    Private Sub tmsStrretView_Click(sender As Object, e As EventArgs) Handles tsmStrretView.Click
        ' With nothing selected, -1 is passed to StreetViewIndex.
        Dim idx As Integer = -1

        If lvwGpx.SelectedIndices.Count > 0 Then idx = lvwGpx.SelectedIndices(0)
        walkForm.StreetViewIndex(idx, False, True)

    End Sub

    Public Sub SetPinEx(idx As Integer, Optional flgForce As Boolean = False)

        ' Places a yellow cursor marker at the index on the map's cursor overlay.
        mapForm.CPM.tinySetCursorMarker(idx, GMarkerGoogleType.yellow, mapForm.cursorOverlay)

    End Sub

#Region "helper Mothods"

    Private Sub lvwGpx_KeyDown(sender As Object, e As KeyEventArgs) Handles lvwGpx.KeyDown

        ' --- Ctrl+A で全行選択 ---
        If e.Control AndAlso e.KeyCode = Keys.A Then
            ' Ctrl+A selects every row one item at a time and marks the key as handled.
            For Each item As ListViewItem In lvwGpx.Items
                item.Selected = True
            Next
            e.Handled = True
        End If

        ' --- 連打中なら ↑↓ 操作をロック ---
        If isBSY() Then
            ' While a sync is running, all key presses in the list are swallowed, so arrow keys
            ' cannot move the selection before the current sync finishes.
            e.SuppressKeyPress = True
            e.Handled = True
        End If

    End Sub

    Private Sub lvwGpx_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles lvwGpx.MouseDoubleClick
        If lvwGpx.SelectedItems.Count = 0 Then Exit Sub
        Dim index As Integer = lvwGpx.SelectedIndices(0)

        ' LVW_MOUSE tells the sync that the list already has the row selected, so only the other
        ' views are updated.
        SyncAllByIndex(index, SyncSource.LVW_MOUSE, True)
    End Sub


    Private Sub tmsDelete_Click(sender As Object, e As EventArgs) Handles tsmDelete.Click
        lvwDeleteItem(lvwGpx)

    End Sub
    Private Sub tmsCopy_Click(sender As Object, e As EventArgs) Handles tsmCopy.Click
        CopySelectedRowsToClipboard(lvwGpx)

    End Sub

    Private Sub mnuEditDelete_Click(sender As Object, e As EventArgs) Handles mnuEditDelete.Click
        If MenuTable.AllowMenu(MENU_TABLE_MAIN, sender, LicenseManager.LICENSE_MODE) = False Then Exit Sub
        lvwDeleteItem(lvwGpx)

    End Sub

#End Region

End Class
