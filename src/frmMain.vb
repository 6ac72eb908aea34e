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
    ''' Code carried with a WM_COPYDATA message to mark its payload as a GPX request. The sending
    ''' instance and the receiving instance must use the same value, so change both together.
    ''' </summary>
    Private Const COPYDATA_GPX As Integer = 1
    '二重起動処理   E 2024.04.22

    'Map Form
    Public mapForm As frmMap
    'Find GPX Form
    Public findgpxForm As frmFindGPX

    'Walk
    Public walkForm As frmWalk
    'Stats
    Public statsForm As frmStats
    'Slope
    Public slopeForm As frmSlopeProfile

    'iniファイル名
    Public INI_FileName As String

    'リストタイマーセレクト処理   S 2023.12.12
    Friend WithEvents timLvwSel As System.Windows.Forms.Timer

    ''' <summary>
    ''' Forms timers count in milliseconds, so if this is used as timLvwSel's interval, selection
    ''' changes arriving within 150 ms of each other are handled in one run instead of one run per
    ''' change.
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
    Public prmSlope As T_SLOPEMODE
    Public prmStreetView As T_STREETVIEWE
    Public builtInSlope As List(Of String)
    Public prmStats As T_STATS

    Private isSyncingColWidth As Boolean

    Public bsySync As Boolean

    Public flgSkipSlope As Boolean

    Public ClosingNow As Boolean

    ' クリーンアップ二重実行ガード
    Private ClosingCleanupRunning As Boolean
    ''' <summary>
    ''' Together with ClosingCleanupRunning this tells apart cleanup not started, cleanup in
    ''' progress and cleanup finished. A check of only one of the two cannot separate all three.
    ''' </summary>
    Private ClosingCleanupDone As Boolean

    ''' <summary>
    ''' ReadOnly, so it is assigned once, in a constructor or initializer, and the same manager
    ''' serves this form for its whole life.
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
    Public ViewRows As List(Of T_GPX_LISTITEM)     '範囲（表示中の全件）

    ''' <summary>
    ''' Starts False, so interpolation reads as off until something sets it.
    ''' </summary>
    Public ViewInterpEnabled As Boolean '補間ON/OFF（表示中全部：保険）
    ''' <summary>
    ''' An Integer field starts at 0, so until it is assigned this holds none of the listed factors.
    ''' The tool menu offers off, x2, x4, x8 and x16.
    ''' </summary>
    Public ViewInterpMultiply As Integer '補間の倍率（１・・２・・４・・８・・）

    ''' <summary>
    ''' This and CHILD_NORMAL are plain Booleans, so any True or False passed where they are
    ''' expected acts the same. The names only mark which of the two behaviours a call asks for.
    ''' </summary>
    Public Const CHILD_DIALOG As Boolean = True '子Formの処理の次行で処理をストップさせる
    Public Const CHILD_NORMAL As Boolean = False '子Formは呼び出し元に復帰して処理をそのまま続ける

    Public Const LIST_RENUMBER_MODE As Boolean = True

    'スクリプト用 2023.02.15
    Public ScriptDir As String
    Public ScriptPathByIndex As List(Of String)
    Public ExternalNames As List(Of String)

    '右クリック用   S 2024.05.16
    Private ReadOnly MENU_TABLE_MAIN As List(Of MenuTable.T_MENU_CTRL)
    ''' <summary>
    ''' Like MENU_TABLE_MAIN, this can be assigned only in a constructor or initializer. The list it
    ''' points to stays open to Add and Remove.
    ''' </summary>
    Private ReadOnly MENU_TABLE_MAIN_CTX As List(Of MenuTable.T_MENU_CTRL)

    ''' <summary>
    ''' ReadOnly fixes only the dictionary reference. Entries and the Boolean arrays stored in them
    ''' can still be changed. Reading a missing key through the indexer throws, while TryGetValue
    ''' returns False.
    ''' </summary>
    Private ReadOnly MenuColumnRules As Dictionary(Of String, Boolean())
    ''' <summary>
    ''' Until a column is clicked this reads 0, which is also the index of the first column, so a
    ''' stale or unset value cannot be told apart from a real click on column 0.
    ''' </summary>
    Private _clickedColumnIndex As Integer
    '右クリック用   E 2024.05.16

    'カラム幅の保持  S 2024.07.31
    Private sensorWidthHR As Integer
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

    ''' <summary>
    ''' Components added to this container are disposed when the container itself is disposed.
    ''' </summary>
    Private components As System.ComponentModel.IContainer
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
End Class
