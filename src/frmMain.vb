' The main window: it holds the loaded track rows (MasterRows and ViewRows), the child windows,
' the menu tables and the remembered widths of the sensor columns. The constructor builds the
' controls, the ReadOnly tables and the list columns. Load checks the required assemblies, reads
' the ini file, runs the license check and creates the child forms, which stay hidden until the
' app exits. FormClosing saves settings and closes the child forms, and it does this only once.
' DPI changes are driven through DpiChangeManager, which calls back into the IDpiChangeClient
' methods here. The status-bar helpers and SaveFile route their work to GpxFileIO.
Imports System.ComponentModel
Imports System.Threading
Imports Microsoft.Web.WebView2.Core
Imports Turbo_GPX.DPIProvider
Imports ZXing

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form
    Implements IDpiChangeClient
    Public DEBUG_FILTER As String
    '二重起動処理   S 2024.04.22
    Private Const WM_COPYDATA As Integer = &H4A
    ''' <summary>
    ''' WM_COPYDATA is the Windows message that passes a COPYDATASTRUCT (declared at the end of this
    ''' class) between processes; dwData is the field where a sender can put a kind code such as
    ''' this one.
    ''' </summary>
    Private Const COPYDATA_GPX As Integer = 1
    '二重起動処理   E 2024.04.22

    'Map Form
    Public mapForm As frmMap
    'Find GPX Form
    Public findgpxForm As frmFindGPX

    'Walk
    Public WithEvents walkForm As frmWalk
    'Stats
    Public statsForm As frmStatsExt
    'Slope
    Public slopeForm As frmSlopeProfile

    'iniファイル名
    Public INI_FileName As String

    'リストタイマーセレクト処理   S 2023.12.12
    Friend WithEvents timLvwSel As System.Windows.Forms.Timer

    ''' <summary>
    ''' The Windows Forms Timer counts its interval in milliseconds.
    ''' </summary>
    Private Const TIMER_SELECT_AGGREGATE As Integer = 150 ' まとめて実行したい時間窓
    'リストタイマーセレクト処理   E 2023.12.12
    ' 右クリック選択行の保持
    Private m_CtxLvwItem As ListViewItem
    Private m_CtxEnabledBackup As Dictionary(Of ToolStripItem, Boolean)
    'ファイル保存(csv)用 2023.11.08
    Public keyBaseDir As String
    '検索用   S 2024.03.09
    Private OriginalItems As List(Of ListViewItem)
    '検索用   E 2024.03.09

    'マップメニューの起動時の状態
    Public prmMapCenter As Boolean
    ''' <summary>
    ''' idx is an index into builtInSlope; Load shows its name in the status bar through
    ''' GetSlopCalcName.
    ''' </summary>
    Public prmSlope As T_SLOPEMODE
    ''' <summary>
    ''' Load passes mode to the frmWalk constructor, so it must be read from the ini before the
    ''' child forms are created.
    ''' </summary>
    Public prmStreetView As T_STREETVIEWE
    ''' <summary>
    ''' The list index equals the slope mode number, so the order of the entries must match
    ''' GpxSlope.AssignSlope_Calc.
    ''' </summary>
    Public builtInSlope As List(Of String)
    Public prmStats As T_STATS

    Private isSyncingColWidth As Boolean

    ''' <summary>
    ''' A plain flag behind isBSY, setBSY and rstBSY, with no counting: one rstBSY clears it however
    ''' many setBSY calls came before.
    ''' </summary>
    Public bsySync As Boolean

    Public flgSkipSlope As Boolean

    ''' <summary>
    ''' Set at the start of the close cleanup and never cleared in this class.
    ''' </summary>
    Public ClosingNow As Boolean

    ' クリーンアップ二重実行ガード
    Private ClosingCleanupRunning As Boolean
    ''' <summary>
    ''' Once set, FormClosing lets every later close request through without running the cleanup
    ''' again.
    ''' </summary>
    Private ClosingCleanupDone As Boolean

    ''' <summary>
    ''' Assigned once in the constructor; DpiApplyStartup runs all of its phases in order.
    ''' </summary>
    Private ReadOnly dpiChange As DpiChangeManager
    Private slopeProfileForm As frmSlopeProfile
    'スロープ用 (キャンセル用)
    Private cts As CancellationTokenSource
    'タイトル管理クラス 2023.03.27
    Public TITLEMSG As TitleManager

    '===================================================================
    ' ビュー定義（MasterRows/ViewRows）
    '===================================================================
    Public MasterRows As List(Of T_GPX_LISTITEM)   '全件（基本データ）
    ''' <summary>
    ''' Both lists are created empty in the constructor, so readers such as GetLoadedSensorPresence
    ''' find an empty list rather than Nothing in normal use.
    ''' </summary>
    Public ViewRows As List(Of T_GPX_LISTITEM)     '範囲（表示中の全件）

    Public ViewInterpEnabled As Boolean '補間ON/OFF（表示中全部：保険）
    ''' <summary>
    ''' Starts at 1 in the constructor, the smallest factor of the 1, 2, 4, 8 series.
    ''' </summary>
    Public ViewInterpMultiply As Integer '補間の倍率（１・・２・・４・・８・・）

    Public Const CHILD_DIALOG As Boolean = True '子Formの処理の次行で処理をストップさせる
    Public Const CHILD_NORMAL As Boolean = False '子Formは呼び出し元に復帰して処理をそのまま続ける

    Public Const LIST_RENUMBER_MODE As Boolean = True

    'スクリプト用 2023.02.15
    Public ScriptDir As String
    Public ScriptPathByIndex As List(Of String)
    Public ExternalNames As List(Of String)

    '右クリック用   S 2024.05.16
    Private ReadOnly MENU_TABLE_MAIN As List(Of MenuTable.T_MENU_CTRL)
    Private ReadOnly MENU_TABLE_MAIN_CTX As List(Of MenuTable.T_MENU_CTRL)

    ''' <summary>
    ''' Built once by CreateMenuColumnRules in the constructor.
    ''' </summary>
    Private ReadOnly MenuColumnRules As Dictionary(Of String, Boolean())
    Private _clickedColumnIndex As Integer
    '右クリック用   E 2024.05.16

    'カラム幅の保持  S 2024.07.31
    Private sensorWidthHR As Integer
    ''' <summary>
    ''' Together with sensorWidthHR, these hold the last width at which each sensor column was
    ''' visible. They are 0 until ApplySensorViewColumns first runs, and any value of 0 or less is
    ''' replaced there by LVW_COL_WIDTH_SENSOR.
    ''' </summary>
    Private sensorWidthCadence As Integer
    Private sensorWidthPower As Integer
    Private sensorWidthAirTemp As Integer
    'カラム幅の保持  E 2024.07.31

    ' 実行更新対象のファイル一覧（ロック回避用）
    Private ReadOnly RUNTIME_FILE_TABLE() As String

    ' Exit要求のデバウンス用
    Private exitTimer As System.Threading.Timer

    'THE TRIAL SP用メニュー
    Private ReadOnly MENU_TABLE_TRIALSP As List(Of MenuTable.T_MENU_CTRL)

    Private components As System.ComponentModel.IContainer
    ''' <summary>
    ''' These are menu controls created by the designer; WithEvents lets Handles clauses in the
    ''' partial class attach to their events.
    ''' </summary>
    Friend WithEvents ToolStripMenuItem23 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuToolVIx2 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuToolVIx4 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuToolVIx8 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuToolVIx16 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem25 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuFileRecent As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem26 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents NMEAToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEditJumpIndex As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem24 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuEditJumpDistStart As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEditJumpDistEnd As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SegmentToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem27 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuToolSP As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem28 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripMenuItem4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripMenuItem5 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents InputToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem

    '===================================================================
    ' 起動・終了
    '===================================================================
    Public Sub New()
        ' Starts the "BOOT" lap before any control exists, so the measured time includes
        ' InitializeComponent.
        LapStopwatch.SW_BEGIN("BOOT")
        InitializeComponent()
        ' InitializeComponent の後で設定し、フォントではなく DPI でスケールさせる
        Me.AutoScaleMode = Globals.SCALE_MODE
        ' Escape (frmMain_KeyDown) が lvwGpx にフォーカスがあっても届くように
        Me.KeyPreview = True

        ' ReadOnly fields can only be assigned here or where they are declared, so the DPI
        ' manager, the menu tables and the runtime file list are all set in the constructor.
        dpiChange = New DpiChangeManager()
        MENU_TABLE_MAIN = CreateMenuTableMain()
        MENU_TABLE_MAIN_CTX = CreateMenuTableMainCtx()
        MENU_TABLE_TRIALSP = CreateMenuTableTrialSp()
        MenuColumnRules = CreateMenuColumnRules()
        ' 実行時に読み込まれる(ロックされる)アセンブリ。欠けていれば起動しない
        RUNTIME_FILE_TABLE = {"Newtonsoft.Json.dll", "System.Text.Json.dll", "zxing.dll",
                              "MetadataExtractor.dll", "BouncyCastle.Cryptography.dll", "System.Data.SQLite.dll"}

        MasterRows = New List(Of T_GPX_LISTITEM)
        ViewRows = New List(Of T_GPX_LISTITEM)
        ' With 1, the interpolation factor starts at the bottom of its series.
        ViewInterpMultiply = 1
        ' GpxSlope.AssignSlope_Calc の mode 0..5
        builtInSlope = New List(Of String) From {"Zero", "Raw", "Smoothed", "Distance Average", "Segment Grade", "Chart Grade"}
        TITLEMSG = New TitleManager(Me, "Turbo GPX", "")

        ' The columns are created at their design widths; DpiApplyAfterFramework scales them later
        ' when the DPI changes.
        SetupListViewColumns(lvwGpx)
        InitializeDpi()
    End Sub

    ''' <summary>
    ''' The tool strips are registered at a design DPI of 192. The context menu is registered on its
    ''' own because a ContextMenuStrip is a component and not a child control of the form.
    ''' </summary>
    Private Sub InitializeDpi()
        InitializeToolStripDpi(Me, DESIGN_DPI_192)
        RegisterContextMenuStripDpi(Me, ctxLvwGpx)
    End Sub

    ''' <summary>
    ''' The order of steps matters. Missing assemblies stop the start before anything is read. The
    ''' ini is read before the license check and before the child forms. The child forms are created
    ''' before the license menus are applied.
    ''' </summary>
    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Globals.BOOT_MODE = Globals.BOOT_LOAD
        '[Lock] Block (Core Block4): Shown で解除
        AppInputBlocker.Block("MAIN", 0)

        ' Each listed assembly is checked. The first one that is missing shows a message and ends
        ' the process with EXIT_CODE_ERR_RUNTIME_NG.
        For Each runtimeFile As String In RUNTIME_FILE_TABLE
            If Not RuntimeCheckModule.CheckRuntimeFile(runtimeFile) Then
                ErrMsg("A file needed to run Turbo GPX is missing." & vbCrLf & runtimeFile, "")
                ' Environment.Exit ends the process at once, so neither the rest of Load nor the
                ' FormClosing cleanup (including SaveINI) runs.
                Environment.Exit(Globals.EXIT_CODE_ERR_RUNTIME_NG)
            End If
        Next

        ' 設定(.ini)
        INI_FileName = CM.GetExeExtFileName("ini")
        MakeAppDataFolder()
        Dim ini As New iniFile(INI_FileName)
        ini.EnsureIniUnicode(INI_FileName)
        Dim ver As String = My.Application.Info.Version.ToString(2)
        ' The version is written only when the check fails. A change in the build or revision
        ' number alone therefore does not rewrite it.
        If Not CheckINIVersion(INI_FileName, ver) Then
            ini.WriteValueString("VERSION", "version", ver)
        End If
        ' This runs before the child forms are created, because frmWalk takes prmStreetView.mode
        ' and frmFindGPX and frmStatsExt read their own sections of the same file.
        LoadINI(INI_FileName)
        ' The recent-files menu gets two callbacks: one opens an entry, and the other reports an
        ' entry whose file no longer exists.
        RecentFileModule.InitRecentFiles(mnuFileRecent, INI_FileName, AddressOf OpenRecentFileCore, AddressOf ShowRecentFileMissing)

        ' ライセンス (NG ならプロセス終了): 子フォームの作成前に決める
        LicenseManager.StartupCheck()

        UiTextLoadDefault()
        MapCacheManager.InitMapCache()
        ColorPaletteManager.InitializeColorManager("")

        ' 写真: 対象拡張子 (JPEG 固定, RAW は既定の一覧) とプレビュー/リンクの既定値 (slot 1-3 = リンク種別)
        PhotoExtJudge.SetTargerExt(True, True)
        ' This builds a link setting with the default link mode and the given parameter.
        Dim linkUnit = Function(prm As Integer) New T_PREVIEWPARAMS_UNIT With {.flg = DEFAULT_LINK_MODE, .prm = prm}
        ' Slot 0 of link_unit (Nothing) and slot 0 of LINK_MARKS ("") are unused, so slots 1 to 3
        ' line up in both arrays. Slots 1 and 2 take the time default, and slot 3 takes the
        ' distance default.
        Globals.PreViewParam = New T_PREVIEWPARAMS With {
            .BorderSize = DEFAULT_PREVIEW_BORDERSIZE, .BorderColor = DEFAULT_PREVIEW_BORDERCOLOR, .MaxWidth = DEFAULT_PREVIEW_MAXWIDTH,
            .OffsetX = DEFAULT_PREVIEW_OFFSETX, .OffsetY = DEFAULT_PREVIEW_OFFSETY,
            .link_unit = {Nothing, linkUnit(DEFAULT_PREVIEW_TIME), linkUnit(DEFAULT_PREVIEW_TIME), linkUnit(DEFAULT_PREVIEW_DIST)},
            .LINK_MARKS = {"", DEFAULT_PHOTOLINK_MARK_GPS, DEFAULT_HOTOLINK_MARK_SHOOT, DEFAULT_HOTOLINK_MARK_POS}}

        ' 子フォーム: 非表示のまま終了まで保持する
        mapForm = New frmMap(Me)
        ' Each child form gets Me so it can call back into this form; frmWalk and frmFindGPX also
        ' share lvwGpx.
        walkForm = New frmWalk(Me, lvwGpx, prmStreetView.mode)
        findgpxForm = New frmFindGPX(Me, lvwGpx)
        findgpxForm.LoadParam(INI_FileName, "FIND")
        statsForm = New frmStatsExt(Me)
        statsForm.LoadStatsExtColumns(INI_FileName)

        ' ライセンスのメニュー
        ApplyLicenseMenus()

        ' An idx outside builtInSlope shows as "Raw".
        STPOutputSub(GetSlopCalcName(prmSlope.idx))
        OutputlvwCount()
    End Sub

    ''' <summary>
    ''' A user close asks first; closes by Windows or Application.Exit do not. The cleanup runs
    ''' once: while it runs further close requests are refused, after it they pass.
    ''' </summary>
    Private Sub frmMain_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' After the cleanup has finished, a close is not cancelled, so a second close request
        ' actually ends the form.
        If ClosingCleanupDone Then Return
        ' A close request that arrives while the cleanup is still running, for example during a
        ' child Close, is refused so that the cleanup does not run twice.
        If ClosingCleanupRunning Then
            e.Cancel = True
            Return
        End If
        ' Only a close started by the user asks for confirmation; closes by Windows or by
        ' Application.Exit go straight to the cleanup.
        If e.CloseReason = CloseReason.UserClosing AndAlso Not ConfirmDialogs.ConfirmExit() Then
            e.Cancel = True
            Return
        End If

        ' The flags are set before any work so that a close request made during the cleanup hits
        ' the guard above.
        ClosingCleanupRunning = True
        ClosingNow = True
        Try
            ' Settings are saved first, so they are written even if closing a child form throws
            ' afterwards.
            SaveINI(INI_FileName)
            JsonWatchModule.StopJsonWatch()
            ' 子フォームは UserClosing では Hide するだけなので、終了指示を立ててから閉じる
            If walkForm IsNot Nothing Then walkForm.isAppExit = True : walkForm.Close()
            ' isAppExit is set before Close, because a child form only hides itself on a user
            ' close.
            If findgpxForm IsNot Nothing Then findgpxForm.isAppExit = True : findgpxForm.Close()
            If statsForm IsNot Nothing Then statsForm.isAppExit = True : statsForm.Close()
            If slopeForm IsNot Nothing Then slopeForm.isAppExit = True : slopeForm.Close()
        Finally
            ' Because this is in a Finally, the cleanup counts as done even if a step threw, and a
            ' later close is not blocked.
            ClosingCleanupRunning = False
            ClosingCleanupDone = True
        End Try
    End Sub

    '===================================================================
    ' リストビュー
    '===================================================================
    ''' <summary>
    ''' The 17 GPX columns 0..16 with the headers of Globals.LVW_COL_NAMES. Sensor columns start at
    ''' LVW_COL_WIDTH_SENSOR; ApplySensorViewColumns hides the ones not in use.
    ''' </summary>
    Public Sub SetupListViewColumns(lvw As ListView)
        ' BeginUpdate and EndUpdate hold back repainting until all the columns have been added.
        lvw.BeginUpdate()
        lvw.Columns.Clear()
        For i As Integer = 0 To Globals.LVW_LAST
            Dim width As Integer = LVW_COL_WIDTH_TYP100
            ' Select Case takes the first match, and a column that no case matches keeps
            ' LVW_COL_WIDTH_TYP100.
            Select Case i
                Case LVW_CHK : width = LVW_COL_WIDTH_PHOTOLINK
                Case LVW_NO : width = LVW_COL_WIDTH_TYP050
                Case LVW_TIME : width = LVW_COL_WIDTH_TYP150
                Case LVW_HR To LVW_ATMP : width = LVW_COL_WIDTH_SENSOR
                Case LVW_LABL, LVW_DESC : width = LVW_COL_WIDTH_TYP200
            End Select
            ' AndAlso binds tighter than OrElse, so this reads (NO to SLOP) OrElse (HR to ATMP):
            ' these numeric ranges are right-aligned and every other column is left-aligned.
            Dim align As HorizontalAlignment = If(i >= LVW_NO AndAlso i <= LVW_SLOP OrElse i >= LVW_HR AndAlso i <= LVW_ATMP,
                                                  HorizontalAlignment.Right, HorizontalAlignment.Left)
            lvw.Columns.Add(New ColumnHeader() With {.Text = LVW_COL_NAMES(i), .Width = width, .TextAlign = align})
        Next
        lvw.EndUpdate()
    End Sub

    Public Function IsSensorListView(lvw As ListView) As Boolean
        ' This is true only when a column at index LVW_ATMP exists, so that ApplySensorViewColumns
        ' can index the four sensor columns, which end at LVW_ATMP.
        Return lvw IsNot Nothing AndAlso lvw.Columns.Count > LVW_ATMP
    End Function

    Public Function IsSensorColumn(i As Integer) As Boolean
        Return i >= LVW_HR AndAlso i <= LVW_ATMP
    End Function

    ''' <summary>
    ''' HR counts from 1 (0 is "none"); cadence, power and air temperature count when not NaN.
    ''' </summary>
    Public Sub GetLoadedSensorPresence(ByRef hr As Boolean, ByRef cad As Boolean, ByRef pwr As Boolean, ByRef atmp As Boolean)
        ' All four outputs are cleared first, so a MasterRows that is Nothing or empty reports no
        ' sensors at all.
        hr = False : cad = False : pwr = False : atmp = False
        If MasterRows Is Nothing Then Exit Sub
        For Each r As T_GPX_LISTITEM In MasterRows
            ' A row with HR = 0 and Cadence = NaN counts toward neither sensor; a single row with
            ' a value is enough to set the flag.
            If r.HR > 0 Then hr = True
            If Not Double.IsNaN(r.Cadence) Then cad = True
            If Not Double.IsNaN(r.Power) Then pwr = True
            If Not Double.IsNaN(r.AirTemp) Then atmp = True
        Next
    End Sub

    ''' <summary>
    ''' A sensor column shows exactly when its View menu item is checked. A hidden column keeps its
    ''' last width in sensorWidth* and gets it back on show.
    ''' </summary>
    Public Sub ApplySensorViewColumns()
        If Not IsSensorListView(lvwGpx) Then Exit Sub
        ' These two arrays run in parallel: entry k belongs to column LVW_HR + k, so their order
        ' must follow the column order HR, cadence, power, air temperature.
        Dim menus() As ToolStripMenuItem = {mnuViewHR, mnuViewCadence, mnuViewPower, mnuViewAirTemp}
        Dim widths() As Integer = {sensorWidthHR, sensorWidthCadence, sensorWidthPower, sensorWidthAirTemp}
        For k As Integer = 0 To 3
            Dim col As ColumnHeader = lvwGpx.Columns(LVW_HR + k)
            ' A visible column's current width, which may have been resized by the user, becomes
            ' the remembered width. For example, if HR is widened to 80 and then unchecked, it
            ' hides at 0, and checking it again brings it back at 80.
            If col.Width > 0 Then widths(k) = col.Width
            If widths(k) <= 0 Then widths(k) = LVW_COL_WIDTH_SENSOR
            col.Width = If(menus(k).Checked, widths(k), 0)
        Next
        ' The widths array holds copies of the four fields, so they are written back here.
        sensorWidthHR = widths(0) : sensorWidthCadence = widths(1) : sensorWidthPower = widths(2) : sensorWidthAirTemp = widths(3)
    End Sub

    ''' <summary>The loaded data sets each sensor item's check; the columns follow.</summary>
    Public Sub UpdateSensorViewFromLoadedData()
        ' VB passes a property ByRef through a temporary copy and assigns it back when the call
        ' returns, so each Checked is set from the data.
        GetLoadedSensorPresence(mnuViewHR.Checked, mnuViewCadence.Checked, mnuViewPower.Checked, mnuViewAirTemp.Checked)
        ApplySensorViewColumns()
    End Sub

    '===================================================================
    ' ステータスバー・ビジー
    '===================================================================
    Public Sub STPOutputSub(text As String)
        stpSlope.Text = text
    End Sub

    Public Sub STPOutVIL(text As String)
        stpInterpolation.Text = text
    End Sub

    Public Sub STPOutCount(n As Integer)
        ' The "#,0" format adds group separators: 12345 shows as "Points: 12,345", using the
        ' current culture's separator.
        stpCount.Text = String.Format("Points: {0:#,0}", n)
    End Sub

    Public Sub OutputlvwCount()
        ' This counts the rows now in the list, not the rows in MasterRows.
        STPOutCount(lvwGpx.Items.Count)
    End Sub

    ''' <summary>
    ''' Name of slope method idx (GpxSlope.AssignSlope_Calc); an unknown idx is calculated as Raw.
    ''' </summary>
    Public Function GetSlopCalcName(idx As Integer) As String
        ' For example, idx 7 with six methods falls back to SLOPE_MODE_RAW.
        If idx < 0 OrElse idx >= builtInSlope.Count Then idx = SLOPE_MODE_RAW
        Return builtInSlope(idx)
    End Function

    Public Function isBSY() As Boolean
        Return bsySync
    End Function

    Public Sub setBSY()
        bsySync = True
    End Sub

    Public Sub rstBSY()
        bsySync = False
    End Sub

    '===================================================================
    ' 地図・保存
    '===================================================================
    ''' <summary>
    ''' mode: 0 view, 1 edit, 2 edit one (Globals.MAP_MODE_*); flgMC centres the map on the track.
    ''' </summary>
    Public Sub MapAction(mode As Integer, subMode As Integer, flgMC As Boolean)
        ShowMapFromListView(lvwGpx, mode, subMode, 0, flgMC)
    End Sub

    ''' <summary>
    ''' mode 0 saves all rows, 1 the selected rows. The dialog's file type (GPX, extended GPX, CSV)
    ''' is Globals.FILE_SAVE_*.
    ''' </summary>
    Public Sub SaveFile(mode As Integer)
        Using dlg As New SaveFileDialog()
            dlg.Title = "Save GPX File"
            dlg.Filter = "GPX files (*.gpx)|*.gpx|Extended GPX files (*.gpx)|*.gpx|CSV files (*.csv)|*.csv"
            ' SaveFileDialog.FilterIndex counts from 1. The FILE_SAVE_* values are used both as
            ' the filter index and as the kind in SaveFileAs, so they must follow the filter
            ' order: GPX, extended GPX, CSV.
            dlg.FilterIndex = FILE_SAVE_GPX
            If keyBaseDir <> "" Then dlg.InitialDirectory = keyBaseDir
            ' If the dialog is cancelled, keyBaseDir is left unchanged and nothing is written.
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            keyBaseDir = IO.Path.GetDirectoryName(dlg.FileName)
            SaveFileAs(dlg.FileName, mode, dlg.FilterIndex)
        End Using
    End Sub

    Public Sub SaveFileAs(filePath As String, mode As Integer, kind As Integer)
        Dim startNo As Integer = GetFirstDataNo(lvwGpx)
        Dim endNo As Integer = GetLastDataNo(lvwGpx)
        ' A kind that matches none of the cases saves nothing.
        Select Case kind
            Case FILE_SAVE_GPX, FILE_SAVE_GPX_EXTENDED
                GpxFileIO.SaveGpxFromListView(lvwGpx, filePath, mode, Me, startNo, endNo, kind = FILE_SAVE_GPX_EXTENDED)
            Case FILE_SAVE_CSV
                GpxFileIO.SaveCsvFromListView(lvwGpx, filePath, mode, Me, startNo, endNo)
        End Select
    End Sub

    '===================================================================
    ' DPI (DpiChangeManager: Begin → Framework → ApplyAfterFramework → Application → Completed → End)
    '===================================================================
    Public Sub DpiApplyStartup()
        ' The design DPI comes from the tool strips, and the current DPI comes from the form's
        ' AutoScale state.
        Dim designDpi As Integer = GetToolStripDesignDpi(Me)
        dpiChange.BeginChangeStartup(Me, designDpi, GetCurrentAutoScaleDpi(Me))
        ' The Finally makes sure EndChange runs even if a phase throws, so the manager is never
        ' left in the middle of a change.
        Try
            dpiChange.FrameworkChanged(Me)
            dpiChange.ApplyAfterFramework(Me)
            dpiChange.ApplicationChanged(Me)
            dpiChange.NotifyCompleted(Me)
        Finally
            dpiChange.EndChange()
        End Try
    End Sub

    ''' <summary>
    ''' At start-up (no suggested rectangle) the tool strips go from design to current DPI; on a
    ''' change, from old to new, with the list's column widths.
    ''' </summary>
    Public Sub DpiApplyAfterFramework(info As T_DPI_CHANGE_INFO) Implements IDpiChangeClient.DpiApplyAfterFramework
        ' An empty suggested rectangle marks the start-up pass, where only the tool strips are
        ' scaled.
        If info.SuggestedRectangle.IsEmpty Then
            ApplyToolStripDpiStartup(Me, info.NewDpi)
            Exit Sub
        End If
        ApplyToolStripDpiChange(Me, info.OldDpi, info.NewDpi)
        ' If either DPI is 0 or less, or the DPI has not changed, the column widths are left
        ' alone.
        If info.OldDpi <= 0 OrElse info.NewDpi <= 0 OrElse info.OldDpi = info.NewDpi Then Exit Sub
        For Each col As ColumnHeader In lvwGpx.Columns
            ' Columns with width 0 (hidden sensor columns) are skipped; their remembered widths
            ' are scaled below instead, so they show at the right size for the new DPI.
            If col.Width > 0 Then col.Width = ScaleWidthByDpi(col.Width, info.NewDpi, info.OldDpi)
        Next
        sensorWidthHR = ScaleWidthByDpi(sensorWidthHR, info.NewDpi, info.OldDpi)
        sensorWidthCadence = ScaleWidthByDpi(sensorWidthCadence, info.NewDpi, info.OldDpi)
        sensorWidthPower = ScaleWidthByDpi(sensorWidthPower, info.NewDpi, info.OldDpi)
        sensorWidthAirTemp = ScaleWidthByDpi(sensorWidthAirTemp, info.NewDpi, info.OldDpi)
    End Sub

    Public Sub DpiChangeCompleted(info As T_DPI_CHANGE_INFO) Implements IDpiChangeClient.DpiChangeCompleted
        DebOut(String.Format("[DPI][END][{0}->{1}][{2}][{3}][{4}]", info.OldDpi, info.NewDpi,
                             info.BoundsBeforeFramework, info.BoundsAfterFramework, info.BoundsAfterApplication), CM.LVL_DEBUG)
    End Sub

    ''' <summary>
    ''' One list row's data, kept in the row's Tag.
    ''' </summary>
    Public Class T_GPX_LISTITEM
        Public TimeUtc As Date
        Public Latitude As Double
        Public Longitude As Double
        Public Elevation As Double
        Public Speed As Double
        Public Distance As Double
        Public Gap As Double
        Public Slope As Double
        Public Heading As String
        Public HeadingDeg As Double
        ''' <summary>
        ''' A value of 0 means there is no heart rate reading.
        ''' </summary>
        Public HR As Integer
        ''' <summary>
        ''' Cadence, Power and AirTemp use NaN for a missing reading.
        ''' </summary>
        Public Cadence As Double
        Public Power As Double
        Public AirTemp As Double
        Public RawSpeed As Double
        Public RawCourse As Double
        Public Label As String
        Public Description As String
        Public MatchId As Integer
        Public IsInterpolated As Boolean
    End Class

    Public Structure T_SLOPEMODE
        ''' <summary>
        ''' An index into builtInSlope.
        ''' </summary>
        Public idx As Integer
        Public win_siz As Integer
        Public gap As Single
        Public distance As Single
    End Structure

    Public Structure T_STREETVIEWE
        Public mode As Boolean
    End Structure

    Public Structure T_STATS
        Public OutlierMode As Integer
        Public ExcludeZero As Boolean
    End Structure

    Public Enum SyncSource
        LVW_KEY
        LVW_KEYBOARD_CURSOR
        LVW_MOUSE
        PINONLY
    End Enum

    ' Column indexes of lvwGpx (Globals.LVW_*)
    Public Enum LvwColumn
        maxz = LVW_ELEV
        speed = LVW_SPED
        dist = LVW_DIST
        slp = LVW_SLOP
        atmp = LVW_ATMP
    End Enum

    ' WM_COPYDATA payload
    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential)>
    Public Structure COPYDATASTRUCT
        Public dwData As IntPtr
        Public cbData As Integer
        Public lpData As IntPtr
    End Structure
End Class
