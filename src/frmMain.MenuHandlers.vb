' Handles the main window's menus, list context menu, file drag-and-drop and walk/race window
' events for the GPX point list in lvwGpx. Nearly every menu handler first asks
' MenuTable.AllowMenu with the main or context-menu table and LicenseManager.LICENSE_MODE, and
' does nothing when refused. Drops are accepted all-or-nothing, then either one text file or a
' name-sorted batch of GPX files is opened. View interpolation keeps its state in
' ViewInterpEnabled and ViewInterpMultiply, set by the On/Off pair and applied through
' InterpolationUpdate. The context menu's Opening stores the clicked row and column in
' m_CtxLvwItem and _clickedColumnIndex for the Click handlers that run afterwards, and Closed
' restores the Enabled states it backed up.
Option Strict On

Imports System.IO
Imports System.Windows.Forms
Imports GMap.NET
Imports GMap.NET.WindowsForms
Imports TurboGpxRot = Turbo_GPX

Partial Public Class frmMain

    Inherits Form
    Implements IDpiChangeClient


    'Windows フォーム デザイナーで必要です。

    Private Sub lvwGpx_DragDrop(sender As Object, e As DragEventArgs) Handles lvwGpx.DragDrop

        ' Non-file drag data becomes Nothing, which HandleDragDrop rejects through
        ' CanAcceptDroppedFiles.
        Dim dropped As String() = If(e.Data.GetDataPresent(DataFormats.FileDrop), CType(e.Data.GetData(DataFormats.FileDrop), String()), Nothing)
        HandleDragDrop(dropped)

    End Sub

    ''' <summary>
    ''' Returns the first dropped path that exists on disk, or "" when the event, the file-drop data
    ''' or every path is missing.
    ''' </summary>
    Private Function GetFirstDroppedFilePath(e As DragEventArgs) As String

        Dim paths As String() = Nothing
        If e Is Nothing Then Return ""
        If Not e.Data.GetDataPresent(DataFormats.FileDrop) Then Return ""

        paths = CType(e.Data.GetData(DataFormats.FileDrop), String())
        If paths Is Nothing Then Return ""
        If paths.Length = 0 Then Return ""

        For Each path As String In paths
            If File.Exists(path) Then
                Return path
            End If
        Next

        Return ""

    End Function

    ''' <summary>
    ''' Maps a file to the menu item whose permission governs opening it, so a drop is allowed
    ''' exactly when that menu would be. Extensions are lower-cased first, so "Track.GPX" maps to
    ''' mnuFileOpenNew; any extension other than .gpx or .txt gives Nothing.
    ''' </summary>
    Private Function GetDropMenuSender(filePath As String) As Object

        Select Case Path.GetExtension(filePath).ToLowerInvariant()
            Case ".gpx"
                Return mnuFileOpenNew
            Case ".txt"
                Return mnuFileOpenText
            Case Else
                Return Nothing
        End Select

    End Function

    ''' <summary>
    ''' All-or-nothing check: every path must exist, have a mapped menu and be allowed. Dropping
    ''' a.gpx with photo.jpg is refused as a whole because photo.jpg has no menu; an empty or
    ''' Nothing array is refused too.
    ''' </summary>
    Private Function CanAcceptDroppedFiles(paths As String()) As Boolean

        If paths Is Nothing Then Return False
        If paths.Length = 0 Then Return False

        For Each path As String In paths
            If Not File.Exists(path) Then Return False

            Dim sender As Object = GetDropMenuSender(path)
            If sender Is Nothing Then Return False
            If Not MenuTable.AllowMenu(MENU_TABLE_MAIN, sender, LicenseManager.LICENSE_MODE) Then Return False
        Next

        Return True

    End Function

    ''' <summary>
    ''' Copy shows the copy cursor; None shows the no-drop cursor and the drop is not delivered to
    ''' DragDrop.
    ''' </summary>
    Private Function HandleDragEnter(paths As String()) As DragDropEffects

        If Not CanAcceptDroppedFiles(paths) Then
            Return DragDropEffects.None
        End If

        Return DragDropEffects.Copy

    End Function

    ''' <summary>
    ''' The check is repeated here because the files may have changed between DragEnter and the
    ''' drop.
    ''' </summary>
    Private Sub HandleDragDrop(paths As String())

        If Not CanAcceptDroppedFiles(paths) Then Exit Sub

        Dim gpxFiles As New List(Of String)
        Dim firstTxtPath As String = ""

        ' Scans in drop order; the first .txt ends the scan, so any GPX files are then ignored.
        ' Dropping a.gpx, notes.txt, b.gpx adds only a.gpx and then opens notes.txt alone.
        For Each filePath As String In paths
            If Not File.Exists(filePath) Then Continue For

            Select Case Path.GetExtension(filePath).ToLowerInvariant()
                Case ".txt"
                    firstTxtPath = filePath
                    Exit For
                Case ".gpx"
                    gpxFiles.Add(filePath)
                Case Else
                    Continue For
            End Select
        Next

        If firstTxtPath <> "" Then
            InputTextFileProc.OpenFileText(Me, firstTxtPath)
            Exit Sub
        End If

        If gpxFiles.Count = 0 Then Exit Sub

        ' Files open in case-insensitive name order: "b.GPX" and "A.gpx" open as A.gpx first.
        gpxFiles.Sort(StringComparer.OrdinalIgnoreCase)

        ' iSid counts 1..iNum across the batch and iNum is the batch size; only the first file is
        ' opened with view id 3 and the rest with 0. For A.gpx and b.GPX the calls are (A.gpx, 3,
        ' 1, 2) and (b.GPX, 0, 2, 2).
        Dim anyOpened As Boolean = False
        Dim iNum As Integer = gpxFiles.Count
        Dim iSid As Integer = 0

        For Each gpxPath As String In gpxFiles
            iSid += 1
            Dim iVid As Integer = If(anyOpened, 0, 3) 'VIEW_ID.DROP

            CM.DebOut($"[FIL][OPE][DRP][{gpxPath}]", CM.LVL_DEBUG)
            OpenFileGpx(gpxPath, iVid, iSid, iNum)

            anyOpened = True
        Next

    End Sub

    Private Sub ForwardToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles tsmSelDistFo.Click
        ListViewDistanceSelectModule.SelectForwardByDistance(lvwGpx, m_CtxLvwItem)
    End Sub

    Private Sub BackwardToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles tsmSelDistBa.Click
        ListViewDistanceSelectModule.SelectBackwardByDistance(lvwGpx, m_CtxLvwItem)
    End Sub

    Private Sub tsmSelInvert_Click(sender As Object, e As EventArgs) Handles tsmSelInvert.Click
        ListViewUtils.InvertSelectedItems(lvwGpx)
    End Sub

    ''' <summary>
    ''' Reports only the flag; the multiplier is in ViewInterpMultiply.
    ''' </summary>
    Function isViewInterpolation() As Boolean

        Return ViewInterpEnabled

    End Function

    ''' <summary>
    ''' Input stays blocked under the "VIL" key for the whole change; the Finally unblocks it even
    ''' when the photo-link check returns early or a call throws. Turning off only acts when
    ''' interpolation is currently on, so repeated Off clicks do not refresh the list.
    ''' </summary>
    Public Sub ViewInterpolation(mode As Integer)

        AppInputBlocker.Block("VIL", 0)

        Try
            If mode = INTERPOLATION_OFF Then
                If isViewInterpolation() Then
                    ViewInterpolationOff(False)
                End If
            Else
                ViewInterpolationOn(mode)
            End If

            ' PhotoLink が「表示されているとき」のみ連動再構築
            If Not PhotoGpxModule.isPhotoLink("") Then Return

            ' The user chooses between rebuilding photo links from Globals.oldPhotoLinkFolder and
            ' clearing them.
            If ConfirmRebuildPhotoLink() Then
                mapForm.LinkGpxPhoto(Globals.oldPhotoLinkFolder, lvwGpx, Nothing)
            Else
                PhotoGpxModule.PhotoLinkClear(lvwGpx, mapForm)
            End If

        Finally
            AppInputBlocker.Unblock("VIL")
        End Try

    End Sub

    ''' <summary>
    ''' Does nothing on an empty list, leaving the interpolation state unchanged. The logging lines
    ''' use the multiplier as passed, before the check below.
    ''' </summary>
    Public Sub ViewInterpolationOn(Optional multiply As Integer = 2,
                                   Optional noupdate As Boolean = False)

        If lvwGpx.Items.Count = 0 Then Exit Sub

        CM.DebOut($"[IPL][ON ][{multiply}]", CM.LVL_DEBUG)
        STPOutVIL($"x{multiply}")

        ' 対応する倍率の検査
        Select Case multiply
            ' Only powers of two up to 16 are kept; any other value such as 3 or 0 becomes 1,
            ' which, like an explicit 1, leaves interpolation disabled with multiplier 1.
            Case 1, 2, 4, 8, 16
                ' OK
            Case Else
                multiply = 1  ' 不正値→無効扱い
        End Select

        ' 内部状態設定
        ViewInterpEnabled = multiply > 1
        ViewInterpMultiply = multiply

        InterpolationUpdate(noupdate)

    End Sub


    ''' <summary>
    ''' Resets to the same state an invalid multiplier gives: disabled with multiplier 1.
    ''' </summary>
    Public Sub ViewInterpolationOff(Optional noupdate As Boolean = False)

        CM.DebOut("[IPL][OFF]", CM.LVL_DEBUG)
        STPOutVIL("")

        ViewInterpEnabled = False
        ViewInterpMultiply = 1

        InterpolationUpdate(noupdate)

    End Sub

    ''' <summary>
    ''' Passing noupdate True changes only the caller's state; the list, data and statistics are
    ''' refreshed on a later call with False.
    ''' </summary>
    Public Sub InterpolationUpdate(noupdate As Boolean)

        If Not noupdate Then
            ' The final argument is True only when automatic recalculation is checked and
            ' interpolation is off.
            GpxFileIO.RefreshViewRowsAndRender(lvwGpx, Globals.myTimeZone, Me, False, True, mnuEditReCalc.Checked AndAlso (Not ViewInterpEnabled))

            DataUpdate(mnuEditReCalc.Checked)

            ShowStats(True, False)

        End If

    End Sub
#Region "補間"
    Private Sub mnuToolVIOff_Click(sender As Object, e As EventArgs) Handles mnuToolVIOff.Click

        If Not MenuTable.AllowMenu(MENU_TABLE_MAIN, sender, LicenseManager.LICENSE_MODE) Then Exit Sub

        ViewInterpolation(INTERPOLATION_OFF)

    End Sub

    ''' <summary>
    ''' One handler serves all four multipliers; the factor is read from the trailing digits of the
    ''' clicked item's Name.
    ''' </summary>
    Private Sub mnuToolVI_Click(sender As Object, e As EventArgs) Handles mnuToolVIx2.Click, mnuToolVIx4.Click, mnuToolVIx8.Click, mnuToolVIx16.Click

        If Not MenuTable.AllowMenu(MENU_TABLE_MAIN, sender, LicenseManager.LICENSE_MODE) Then Exit Sub

        Dim item As ToolStripMenuItem = TryCast(sender, ToolStripMenuItem)
        If item Is Nothing Then Exit Sub

        Dim key As String = item.Name

        ' 末尾の数字だけを抜き出す
        Dim i As Integer = key.Length - 1
        ' Walks back from the last character while it is a digit. For "mnuToolVIx16" it stops at
        ' the "x", so numberText is "16" and the value is 16.
        While i >= 0 AndAlso Char.IsDigit(key(i))
            i -= 1
        End While

        Dim numberText As String = key.Substring(i + 1)
        Dim val As Integer = 2
        ' A name without trailing digits gives "", TryParse fails and sets val to 0, so 2 is
        ' restored as the default.
        If Not Integer.TryParse(numberText, val) Then
            val = 2
        End If

        ViewInterpolation(val)

    End Sub
#End Region
#Region "RECENT"
    ''' <summary>
    ''' Returns False for an empty path, a file that no longer exists or a type other than 1 (GPX)
    ''' and 3 (text), so callers can tell when nothing was opened.
    ''' </summary>
    Private Function OpenRecentFileCore(fileType As Integer, filePath As String) As Boolean

        If filePath = "" Then
            Return False
        End If

        If Not File.Exists(filePath) Then
            Return False
        End If

        Select Case fileType

            Case 1
                CM.DebOut($"[FIL][OPE][RST[{filePath}]", CM.LVL_DEBUG)
                ' GPX opening is wrapped in an input block whose Finally releases "OPEN_GPX" even
                ' if OpenFileGpx throws; the text branch opens without a block.
                AppInputBlocker.Block("OPEN_GPX", 0)
                Try
                    OpenFileGpx(filePath, 3, 0, 0)
                Finally
                    AppInputBlocker.Unblock("OPEN_GPX")
                End Try
                Return True

            Case 3
                InputTextFileProc.OpenFileText(Me, filePath)
                Return True

        End Select

        Return False

    End Function

    Private Sub ShowRecentFileMissing(fileType As Integer, filePath As String)
        ' Puts the missing path on its own line under the message.
        CM.ErrMsg("The file was not found and has been removed from Recent Files." & Environment.NewLine & filePath, "Recent Files")
    End Sub


#End Region
    'PhotoLink
    Public Function ConfirmRebuildPhotoLink() As Boolean
        ' Yes is the default button, so pressing Enter rebuilds the links.
        Return MessageBox.Show("Interpolation changed the points." & vbCrLf & "Rebuild photo links now?", "Photo Link", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = DialogResult.Yes
    End Function

    Private Sub IndexToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles mnuEditJumpIndex.Click

        If Not MenuTable.AllowMenu(MENU_TABLE_MAIN, sender, LicenseManager.LICENSE_MODE) Then Exit Sub

        JumpToRowWithInput(lvwGpx)

    End Sub

    Private Sub mnuEditJumpDistStart_Click(sender As Object, e As EventArgs) Handles mnuEditJumpDistStart.Click

        If Not MenuTable.AllowMenu(MENU_TABLE_MAIN, sender, LicenseManager.LICENSE_MODE) Then Exit Sub

        JumpToDistanceFromStartWithInput(lvwGpx)

    End Sub


    Private Sub mnuEditJumpDistEnd_Click(sender As Object, e As EventArgs) Handles mnuEditJumpDistEnd.Click

        If Not MenuTable.AllowMenu(MENU_TABLE_MAIN, sender, LicenseManager.LICENSE_MODE) Then Exit Sub

        JumpToDistanceToGoalWithInput(lvwGpx)

    End Sub

    ''' <summary>
    ''' The distance is entered in km and converted to metres; 5 km yields a window from 5000 m
    ''' before the selected point up to the point itself, since the forward distance is 0.
    ''' </summary>
    Private Sub SegementProfile()

        Dim dlg As frmInput.T_INPUT_DECIMAL_RESULT
        dlg = frmInput.InputDecimal("Slope Profile", "Before distance", 0D, 50D, 1, 5D, 0.5D, "km")
        If Not dlg.IsOk Then Exit Sub

        ShowSegmentProfile(lvwGpx, CDbl(dlg.Value) * 1000.0, 0.0)

    End Sub

    ''' <summary>
    ''' Needs at least two rows and a selection; only the first selected row is used. Negative
    ''' distances are clamped to 0, and with both at 0 there is nothing to show.
    ''' </summary>
    Private Sub ShowSegmentProfile(lvw As ListView, minusDistanceM As Double, plusDistanceM As Double)
        If lvw Is Nothing Then Exit Sub
        If lvw.Items.Count < 2 Then Exit Sub
        If lvw.SelectedIndices.Count <= 0 Then
            CM.InfoMsg("Select a point first.", "")
            Exit Sub
        End If

        If minusDistanceM < 0.0 Then minusDistanceM = 0.0
        If plusDistanceM < 0.0 Then plusDistanceM = 0.0
        If minusDistanceM <= 0.0 AndAlso plusDistanceM <= 0.0 Then Exit Sub

        Dim selIndex As Integer = lvw.SelectedIndices(0)
        Dim selItem As T_GPX_LISTITEM = TryCast(lvw.Items(selIndex).Tag, T_GPX_LISTITEM)
        If selItem Is Nothing Then Exit Sub

        ' Trace: a point at 12,000 m with 5000 m before gives a displayed range of 7000 to 12,000
        ' m.
        Dim startDistance As Double = selItem.Distance - minusDistanceM
        Dim endDistance As Double = selItem.Distance + plusDistanceM

        ' Points are collected 1000 m beyond each end, 6000 to 13,000 m in the trace, while the
        ' exact range is passed on separately, so the chart has data slightly past the shown
        ' range.
        Dim segmentMarginM As Double = 1000.0
        Dim segmentStartDistance As Double = startDistance - segmentMarginM
        Dim segmentEndDistance As Double = endDistance + segmentMarginM

        Dim profilePoints As New List(Of frmSlopeProfile.T_SEGMENT_PROFILE_POINT)
        For i As Integer = 0 To lvw.Items.Count - 1
            Dim gpxItem As T_GPX_LISTITEM = TryCast(lvw.Items(i).Tag, T_GPX_LISTITEM)
            If gpxItem Is Nothing Then Continue For
            If gpxItem.Distance < segmentStartDistance Then Continue For
            If gpxItem.Distance > segmentEndDistance Then Continue For

            Dim pt As New frmSlopeProfile.T_SEGMENT_PROFILE_POINT
            pt.DistanceM = gpxItem.Distance
            pt.ElevationM = gpxItem.Elevation
            pt.SlopePercent = gpxItem.Slope
            profilePoints.Add(pt)
        Next

        ' With fewer than two points in range nothing is drawn and no message appears.
        If profilePoints.Count < 2 Then Exit Sub

        ' The profile window is reused while alive and recreated after it has been closed and
        ' disposed; it is shown before the data is set so the Refresh below paints it.
        If slopeForm Is Nothing OrElse slopeForm.IsDisposed Then
            slopeForm = New frmSlopeProfile(Me)
        End If
        If Not slopeForm.Visible Then
            slopeForm.Show()
        End If

        Const xAxisTickMarginM As Double = 500.0
        slopeForm.SetSegmentProfileData(profilePoints, xAxisTickMarginM, startDistance, endDistance)
        slopeForm.Activate()
        slopeForm.Refresh()
    End Sub

    Private Sub mnuToolSP_Click(sender As Object, e As EventArgs) Handles mnuToolSP.Click
        If Not MenuTable.AllowMenu(MENU_TABLE_MAIN, sender, LicenseManager.LICENSE_MODE) Then Exit Sub
        SegementProfile()
    End Sub

    Private Sub mnuGpxInfo_Click(sender As Object, e As EventArgs) Handles mnuGpxInfo.Click

        If Not MenuTable.AllowMenu(MENU_TABLE_MAIN, sender, LicenseManager.LICENSE_MODE) Then Exit Sub

        ' The window title is refreshed from GpxMeta.Load.Meta_Name only after the modal dialog
        ' returns.
        My.Forms.frmGpxInfo.ShowDialog(Me)

        TITLEMSG.UpdateTitle(GpxMeta.Load.Meta_Name, TitleManager.TITLE_UPDATE, True)

    End Sub

    Private Sub InputToolStripMenuItem_Click(sender As Object, e As EventArgs)
        InputBox("AAAA")
    End Sub

#Region "右クリック"
    ''' <summary>
    ''' Search (and its separator) shows only on the columns GpxSearch can search, so Opening
    ''' applies this by the clicked column.
    ''' </summary>
    Private Function CreateMenuColumnRules() As Dictionary(Of String, Boolean())
        ' The array holds Globals.LVW_LAST + 1 flags because VB array bounds are inclusive; index
        ' i is True when GpxSearch can search column i. Both menu keys share this one array.
        Dim searchable(Globals.LVW_LAST) As Boolean
        For i As Integer = 0 To Globals.LVW_LAST
            searchable(i) = GpxSearch.CanSearchField(i)
        Next
        Return New Dictionary(Of String, Boolean()) From {{"tsmSearch", searchable}, {"tsmSearchBar", searchable}}
    End Function

    ''' <summary>
    ''' Records the row and column under the mouse for the Click handlers and backs up the items'
    ''' Enabled before the column rules change it. An empty list shows no menu.
    ''' </summary>
    Private Sub ctxLvwGpx_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles ctxLvwGpx.Opening
        If lvwGpx.Items.Count = 0 Then
            e.Cancel = True
            Exit Sub
        End If

        ' A click below the last row gives a Nothing item, and the Click handlers that read
        ' m_CtxLvwItem then exit.
        Dim pt As Point = lvwGpx.PointToClient(Cursor.Position)
        m_CtxLvwItem = lvwGpx.HitTest(pt).Item
        ' Items(0).Bounds.X is negative when the list is scrolled sideways, so subtracting it
        ' turns the mouse X into a content X. Scrolled 200 px with the mouse at X 50 gives 50 -
        ' (-200) = 250.
        _clickedColumnIndex = ListViewUtils.GetColumnIndexAtX(lvwGpx, pt.X - lvwGpx.Items(0).Bounds.X)

        ' The backup is taken before the column rules run, so Closed can restore the Enabled
        ' states they change.
        m_CtxEnabledBackup = New Dictionary(Of ToolStripItem, Boolean)
        For Each it As ToolStripItem In ctxLvwGpx.Items
            m_CtxEnabledBackup(it) = it.Enabled
        Next
        For Each menuName As String In MenuColumnRules.Keys
            MenuUtils.ApplyTopMenuByRule(ctxLvwGpx, _clickedColumnIndex, menuName, MenuColumnRules)
        Next
    End Sub

    ''' <summary>
    ''' m_CtxLvwItem stays set: the items' Click handlers read it after the menu has closed.
    ''' </summary>
    Private Sub ctxLvwGpx_Closed(sender As Object, e As ToolStripDropDownClosedEventArgs) Handles ctxLvwGpx.Closed
        ' Clearing the backup after restoring means a second Closed does nothing.
        If m_CtxEnabledBackup Is Nothing Then Exit Sub
        For Each kv As KeyValuePair(Of ToolStripItem, Boolean) In m_CtxEnabledBackup
            kv.Key.Enabled = kv.Value
        Next
        m_CtxEnabledBackup = Nothing
    End Sub

    Private Sub tsmEdit_Click(sender As Object, e As EventArgs) Handles tsmEdit.Click
        If Not MenuTable.AllowMenu(MENU_TABLE_MAIN_CTX, sender, LicenseManager.LICENSE_MODE) Then Exit Sub
        MapAction(MAP_MODE_EDIT, 1, True)
    End Sub

    ''' <summary>
    ''' Set copies the right-clicked row into the map edit section's start or end; Reset clears it.
    ''' The boundary pins are redrawn either way.
    ''' </summary>
    Private Sub tsmBoundary_Click(sender As Object, e As EventArgs) Handles tsmStartSet.Click, tsmStartReset.Click, tsmEndSet.Click, tsmEndReset.Click
        If Not MenuTable.AllowMenu(MENU_TABLE_MAIN_CTX, sender, LicenseManager.LICENSE_MODE) Then Exit Sub
        If mapForm Is Nothing Then Exit Sub

        ' Both Start items target the start slot and both End items the end slot.
        Dim kind As Integer = If(sender Is tsmStartSet OrElse sender Is tsmStartReset, EDIT_SET_START, EDIT_SET_END)
        Dim row As ListViewItem = Nothing
        ' Only Set builds a row; Reset leaves row Nothing, which clears the slot. The stored item
        ' is a clone of the row's data, so later changes to the list row do not alter the
        ' boundary, and Index + 1 is its one-based position.
        If sender Is tsmStartSet OrElse sender Is tsmEndSet Then
            Dim gdt As T_GPX_LISTITEM = If(m_CtxLvwItem Is Nothing, Nothing, TryCast(m_CtxLvwItem.Tag, T_GPX_LISTITEM))
            If gdt Is Nothing Then Exit Sub
            row = GpxListViewRegister.CreateItem(GpxFileIO.CloneGpxItem(gdt), m_CtxLvwItem.Index + 1, Globals.myTimeZone, False, False)
        End If
        mapForm.hdft(kind) = row
        MapEditPinManager.ShowEditBoundaryPins(mapForm)
    End Sub

    Private Sub tsmSearch_Click(sender As Object, e As EventArgs) Handles tsmSearchMin.Click, tsmSearchMax.Click
        If Not MenuTable.AllowMenu(MENU_TABLE_MAIN_CTX, sender, LicenseManager.LICENSE_MODE) Then Exit Sub
        ' The clicked column is checked again because the menu items can still be reached for a
        ' column the rules did not enable.
        If Not GpxSearch.CanSearchField(_clickedColumnIndex) Then Exit Sub

        Dim idx As Integer
        If sender Is tsmSearchMax Then
            ' Both searches scan the whole list forward from row 0. The result is zero-based and
            ' JumpToRowNumber takes a one-based number, hence idx + 1; a negative result means no
            ' match and no jump.
            idx = GpxSearch.FindMaxIndex(lvwGpx, _clickedColumnIndex, 0, GpxSearch.SCH_DIR_FWD)
        Else
            idx = GpxSearch.FindMinIndex(lvwGpx, _clickedColumnIndex, 0, GpxSearch.SCH_DIR_FWD)
        End If
        If idx >= 0 Then JumpToRowNumber(lvwGpx, idx + 1)
    End Sub

    Private Sub tsmSelectClear_Click(sender As Object, e As EventArgs) Handles tsmSelectClear.Click
        If Not MenuTable.AllowMenu(MENU_TABLE_MAIN_CTX, sender, LicenseManager.LICENSE_MODE) Then Exit Sub
        ListViewSelectClear()
    End Sub

    Private Sub tsmStatistics_Click(sender As Object, e As EventArgs) Handles tsmStatistics.Click
        If Not MenuTable.AllowMenu(MENU_TABLE_MAIN_CTX, sender, LicenseManager.LICENSE_MODE) Then Exit Sub
        ShowStats(True, True)
    End Sub
#End Region

    Private Sub lvwGpx_DragEnter(sender As Object, e As DragEventArgs) Handles lvwGpx.DragEnter
        Dim dropped As String() = If(e.Data.GetDataPresent(DataFormats.FileDrop), CType(e.Data.GetData(DataFormats.FileDrop), String()), Nothing)
        e.Effect = HandleDragEnter(dropped)
    End Sub

    ''' <summary>
    ''' CheckOnClick items have already flipped themselves before Click.
    ''' </summary>
    Private Shared Sub ToggleChecked(item As ToolStripMenuItem)
        ' Items without CheckOnClick are flipped here, so both kinds end up flipped exactly once
        ' per click.
        If Not item.CheckOnClick Then item.Checked = Not item.Checked
    End Sub

    ''' <summary>
    ''' Turning automatic recalculation on recalculates the loaded track at once.
    ''' </summary>
    Private Sub mnuEditReCalc_Click(sender As Object, e As EventArgs) Handles mnuEditReCalc.Click
        If Not MenuTable.AllowMenu(MENU_TABLE_MAIN, sender, LicenseManager.LICENSE_MODE) Then Exit Sub
        ToggleChecked(mnuEditReCalc)
        ' Turning recalculation off only changes the check mark; turning it on with no loaded rows
        ' does nothing more.
        If Not mnuEditReCalc.Checked OrElse MasterRows Is Nothing OrElse MasterRows.Count = 0 Then Exit Sub

        ' Master rows are recalculated first and then the list, data and statistics are refreshed
        ' from them.
        GpxFileIO.RecalcMasterRows(Me)
        InterpolationUpdate(False)
    End Sub

    ''' <summary>
    ''' Also serves NMEAToolStripMenuItem; the permission check uses whichever item was clicked.
    ''' </summary>
    Private Sub mnuFileOpenText_Click(sender As Object, e As EventArgs) Handles mnuFileOpenText.Click, NMEAToolStripMenuItem.Click
        If Not MenuTable.AllowMenu(MENU_TABLE_MAIN, sender, LicenseManager.LICENSE_MODE) Then Exit Sub

        Using dlg As New OpenFileDialog()
            dlg.Title = "Open Text File"
            dlg.Filter = "Text / NMEA files (*.txt;*.nmea;*.log)|*.txt;*.nmea;*.log"
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            InputTextFileProc.OpenFileText(Me, dlg.FileName)
        End Using
    End Sub

    ''' <summary>
    ''' Adjust: shows the map and fits its view to the track, as the map tool panel's Adjust does.
    ''' </summary>
    Private Sub mnuMapAds_Click(sender As Object, e As EventArgs) Handles mnuMapAds.Click
        If Not MenuTable.AllowMenu(MENU_TABLE_MAIN, sender, LicenseManager.LICENSE_MODE) Then Exit Sub
        ' The map is opened in view mode first when it is not already shown, so the fit applies to
        ' a visible map.
        If Not isMapView() Then MapAction(MAP_MODE_VIEW, 0, True)
        mapForm.AdjustMapView(mapForm.GMC, True)
    End Sub

    ''' <summary>
    ''' Renumbers No, recomputes headings or recomputes slopes in the list, then commits the list to
    ''' MasterRows and refreshes the map and statistics.
    ''' </summary>
    Private Sub mnuMapUpdate_Click(sender As Object, e As EventArgs) Handles mnuMapUpdateNo.Click, mnuMapUpdateHeadimg.Click, mnuMapUpdateSlope.Click
        If Not MenuTable.AllowMenu(MENU_TABLE_MAIN, sender, LicenseManager.LICENSE_MODE) Then Exit Sub
        If lvwGpx.Items.Count = 0 Then Exit Sub

        ' Each edit changes only the list, so CommitMasterRowsFromLvwGpx follows to copy it back
        ' into MasterRows before anything redraws.
        If sender Is mnuMapUpdateNo Then
            GpxListViewRegister.RenumberNoColumn(lvwGpx)
        ElseIf sender Is mnuMapUpdateHeadimg Then
            GpxFileIO.AssignHeading16(lvwGpx, 0, -1, "MAIN")
        Else
            ' Slopes use the current prmSlope settings over the whole list.
            GpxSlope.AssignSlope(lvwGpx, prmSlope.idx, prmSlope.win_siz, prmSlope.gap, prmSlope.distance, Me, "MAIN", -1)
        End If
        GpxFileIO.CommitMasterRowsFromLvwGpx(lvwGpx, Me, False)

        ' The map is redrawn only when it is open in view mode.
        If mapForm IsNot Nothing AndAlso mapForm.MAP_MODE = MAP_MODE_VIEW AndAlso mapForm.isShow() Then
            mapForm.ShowGpxData(lvwGpx, True, Nothing, True)
            mapForm.UpdateGhostEx()
        End If
        ShowStats(True, False)
    End Sub

    Private Sub mnuToolGpxfromPhoto_Click(sender As Object, e As EventArgs) Handles mnuToolGpxfromPhoto.Click
        If Not MenuTable.AllowMenu(MENU_TABLE_MAIN, sender, LicenseManager.LICENSE_MODE) Then Exit Sub

        Dim folder As String = FolderSelectModule.SelectFolder("Select the photo folder")
        If folder = "" Then Exit Sub

        Using dlg As New SaveFileDialog()
            dlg.Title = "Create GPX from Photos"
            dlg.Filter = "GPX files (*.gpx)|*.gpx"
            ' The suggested name comes from the folder: a folder named Trip proposes Trip.gpx.
            dlg.FileName = Path.GetFileName(folder) & ".gpx"
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub

            Dim n As Integer = PhotoGpxModule.CreateGpxFromPhotos(folder, dlg.FileName, Globals.myTimeZone, Me)
            ' A count of zero or less shows no message.
            If n > 0 Then CM.InfoMsg($"{n} points were written." & vbCrLf & dlg.FileName, "Create GPX")
        End Using
    End Sub

    Private Sub mnuViewSensor_Click(sender As Object, e As EventArgs) Handles mnuViewHR.Click, mnuViewCadence.Click, mnuViewPower.Click, mnuViewAirTemp.Click
        If Not MenuTable.AllowMenu(MENU_TABLE_MAIN, sender, LicenseManager.LICENSE_MODE) Then Exit Sub
        ' Flips the clicked sensor item, then rebuilds the list columns from all sensor check
        ' states.
        ToggleChecked(DirectCast(sender, ToolStripMenuItem))
        ApplySensorViewColumns()
    End Sub

#Region "Walk"
    ''' <summary>
    ''' Shows the list's selected row (or the first) in the walk window's Street View. Nothing
    ''' happens when Street View is not used (mode False).
    ''' </summary>
    Public Sub ListView2StreetView(lvw As ListView, mode As Boolean, flgForced As Boolean)
        If Not mode OrElse walkForm Is Nothing OrElse lvw Is Nothing OrElse lvw.Items.Count = 0 Then Exit Sub
        ' Without a selection the first row is shown.
        Dim idx As Integer = If(lvw.SelectedIndices.Count > 0, lvw.SelectedIndices(0), 0)
        walkForm.StreetViewIndex(idx, True, flgForced)
    End Sub

    ''' <summary>
    ''' Turbo walk: shows the walk window and plays from the selected row in Boost mode, every
    ''' stepEvery rows with intervalMs between steps.
    ''' </summary>
    Public Sub WalkGpxTurbo(stepEvery As Integer, intervalMs As Integer)
        If lvwGpx.Items.Count = 0 OrElse walkForm Is Nothing Then Exit Sub
        ShowWalk()
        ' Boost is set before playback starts, and the walk window's current pitch and field of
        ' view are passed through unchanged.
        walkForm.chkWalkBoost.Checked = True
        walkForm.StartPlayback(stepEvery, intervalMs, walkForm.Pitch, walkForm.Fov, 0, 0)
    End Sub

    Private Sub walkForm_PlaybackIndexChanged(index As Integer) Handles walkForm.PlaybackIndexChanged
        ' The other views are synced to the walked row before the walk statistics are updated for
        ' it.
        SyncAllByIndex(index, SyncSource.LVW_KEY, True)
        walkForm.UpdateWalkStats(index)
    End Sub

    ''' <summary>
    ''' At the end of a walk the statistics are rebuilt for the walked range.
    ''' </summary>
    Private Sub walkForm_PlaybackCompleted() Handles walkForm.PlaybackCompleted
        ShowStats(True, False)
    End Sub

    Private Sub walkForm_WalkHidden(flg As Boolean) Handles walkForm.WalkHidden
        ' The menu check is cleared whenever the walk window reports being hidden, whatever the
        ' flag says.
        mnuMapWalk.Checked = False
    End Sub

    Private Sub walkForm_StreetViewEnabledChanged(enabled As Boolean) Handles walkForm.StreetViewEnabledChanged
        ' Enabling Street View shows the current row at once; disabling it reaches
        ' ListView2StreetView with mode False, which does nothing.
        ListView2StreetView(lvwGpx, enabled, False)
    End Sub
#End Region

#Region "Race"
    ''' <summary>
    ''' Created on first use and recreated once it has been disposed.
    ''' </summary>
    Private raceForm As frmRace
    ''' <summary>
    ''' Seconds between the rows of the race table.
    ''' </summary>
    Private Const RACE_INTERVAL_SEC As Integer = 1

    Private Sub ShowRace()
        If raceForm Is Nothing OrElse raceForm.IsDisposed Then raceForm = New frmRace(Me)
        ' The race table is initialised on every call, including when the window already exists.
        raceForm.InzRace(RACE_INTERVAL_SEC)
    End Sub

    Private Sub mnuMapRace_Click(sender As Object, e As EventArgs) Handles mnuMapRace.Click
        If Not MenuTable.AllowMenu(MENU_TABLE_MAIN, sender, LicenseManager.LICENSE_MODE) Then Exit Sub
        ShowRace()
    End Sub

    ''' <summary>
    ''' The right-clicked row becomes the race start; the race window opens if it is not open.
    ''' </summary>
    Private Sub tsmRaceStart_Click(sender As Object, e As EventArgs) Handles tsmRaceStart.Click
        If Not MenuTable.AllowMenu(MENU_TABLE_MAIN_CTX, sender, LicenseManager.LICENSE_MODE) Then Exit Sub
        Dim gdt As T_GPX_LISTITEM = If(m_CtxLvwItem Is Nothing, Nothing, TryCast(m_CtxLvwItem.Tag, T_GPX_LISTITEM))
        If gdt Is Nothing Then Exit Sub

        ' Makes sure the race window exists before its start is set.
        If raceForm Is Nothing OrElse raceForm.IsDisposed Then ShowRace()
        ' Latitude and longitude are passed as round-trip "R" strings in the invariant culture, so
        ' the decimal separator is always a dot and no digits are lost.
        raceForm.SetRaceParamStart(gdt.Latitude.ToString("R", Globalization.CultureInfo.InvariantCulture),
                                   gdt.Longitude.ToString("R", Globalization.CultureInfo.InvariantCulture), gdt.Heading)
    End Sub
#End Region

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally ensures the base class is disposed even if disposing the components throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
