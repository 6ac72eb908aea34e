' Application-wide constants and shared state: list-view column indices and names, number formats,
' update and HUD bit masks, slope modes, startup stages and map defaults. It also holds mutable
' module-level flags and settings that the rest of the program reads and sets.
Imports GMap.NET

Partial Public Module Globals

    Public Structure T_PREVIEWPARAMS_UNIT
        Public flg As Boolean        ' Paste 有効フラグ
        Public prm As Integer        ' 引数を保持（行/列など）
    End Structure

    ''' <summary>
    ''' Preview layout settings. The two arrays are Nothing until assigned, as for any array field
    ''' of a structure.
    ''' </summary>
    Public Structure T_PREVIEWPARAMS
        Public BorderSize As Integer
        Public BorderColor As Color
        Public OffsetX As Integer
        Public OffsetY As Integer
        Public MaxWidth As Integer


        Public link_unit() As T_PREVIEWPARAMS_UNIT  ' ==== Paste で使う引数をまとめた配列
        Public LINK_MARKS() As String               ' ==== Paste ：リンク表示でのマーク(月曜スタート)
    End Structure

    ''' <summary>
    ''' Track colouring modes, numbered from None = 0.
    ''' </summary>
    Public Enum MapColorMode
        None
        TimeInterval
        DistanceInterval
        HourChange
        DayChange
        userScript
    End Enum

    Public Structure T_MAP_ONLINE_PARAMS
        Public flgTrack As Boolean
        Public flgMarker As Boolean

        ''' <summary>
        ''' Shared default. Because this is a structure it is copied on assignment, so changing
        ''' MapOnlineParam leaves DefaultOn unchanged.
        ''' </summary>
        Public Shared ReadOnly DefaultOn As New T_MAP_ONLINE_PARAMS With {
            .flgTrack = True,
            .flgMarker = True
        }
    End Structure

    ' ===== ExifTool =====
    ' Exiftool呼び出しのタイムアウト(ms). 大量画像処理時の上限時間.
    Public Const EXIFTOOL_BATCH_TIMEOUT_MS As Integer = 300000

    ' ===== UI / DPI =====
    ' 画面の自動スケーリング方式（DPI に基づく）。
    ' フォーム初期化時の AutoScaleMode に使用します。
    Public Const SCALE_MODE As AutoScaleMode = AutoScaleMode.Dpi

    ' ===== Application StartUp Control =====

    ' Startup Mode
    Public Const BOOT_STARTUP As Integer = 0    ' アプリ起動処理中(画面未表示)
    Public Const BOOT_LOAD As Integer = 1       ' アプリロード中(画面遷移処理中)
    Public Const BOOT_SHOW As Integer = 2       ' アプリ初期処理中
    Public Const BOOT_RUN As Integer = 3        ' 全起動処理終了(通常処理モード)
    ''' <summary>
    ''' Current startup stage; it starts at BOOT_STARTUP and holds one of the BOOT_ constants, which
    ''' are numbered 0 to 3 in stage order.
    ''' </summary>
    Public BOOT_MODE As Integer = BOOT_STARTUP

    ' ==== ユーザーショートカットキー関連
    Public flgRegMode As Boolean = False
    Public flgSkipMapViewEdit As Boolean = False
    Public flgSkipMapDelete As Boolean = False      '地図上部品削除時のトラックロス抑止フラグ
    Public flgSkipAutoAdjust As Boolean = False

    ' ==== ヘディングアップカルク有効(先送り）
    Public flgHeadingUpCalc As Boolean = False

    Public m_IsMapEditUpdating As Boolean = False
    Public skipTimeZone As Boolean = False

    ' ===========
    ' ==== app_setting.ini 設定エラー
    ' ===========
    Public Const TRIALDAYS As Integer = 14
    ''' <summary>
    ''' INI error codes are single bits, so several problems can be reported in one value;
    ''' INI_ERR_NONE means there are none.
    ''' </summary>
    Public Const INI_ERR_NONE As UInteger = 0
    Public Const INI_ERR_SETTING As UInteger = &H1
    Public Const INI_ERR_AUTOFIT As UInteger = &H2
    Public Const INI_ERR_FIT As UInteger = &H4
    Public Const INI_ERR_MESH As UInteger = &H8
    Public Const INI_ERR_GLOBALHOTKEY As UInteger = &H10
    Public Const INI_ERR_OHTER As UInteger = &H80

    Public Const DEFAULT_CHART_HEIGHT As Integer = 250

    ' ==== エクセル出力PV用ヘッダータイトル
    Public flgRegWide As Boolean = False

    ' ==========================
    ' =====　コマンドライン =====
    Public CMD_POSIZE As Boolean = True
    ''' <summary>
    ''' Process exit codes: 0 for success, and 1 and 2 for the two failure kinds named.
    ''' </summary>
    Public EXIT_CODE_OK As Integer = 0
    Public EXIT_CODE_ERR_LICENSE_NG As Integer = 1
    Public EXIT_CODE_ERR_RUNTIME_NG As Integer = 2


    ' ===============================
    ' =====　アプリケーション共通 =====
    Public ReadOnly CHART_CONTROL_BACK_COLOR_NORMAL As Color = Color.White
    ''' <summary>
    ''' Ghost charts use a control background different from normal charts, while the plot area is
    ''' white in both.
    ''' </summary>
    Public ReadOnly CHART_CONTROL_BACK_COLOR_GHOST As Color = Color.FromArgb(&HFFF5F5F5)
    Public ReadOnly CHART_PLOT_BACK_COLOR_NORMAL As Color = Color.White
    Public ReadOnly CHART_PLOT_BACK_COLOR_GHOST As Color = Color.White
    Public Const MAX_SPEED As Double = 999.9                  ' 速度上限
    Public Const NOT_USED_NM As Integer = -1                  ' 未定義列番号

    ' ========== 
    ' ==== Version情報
    Public DATA_BASE_DIR As String = ""

    ' ============================
    ' =====　Control Command  =====
    Public Const DOEVENTS_YES As Boolean = True
    Public Const DOEVENTS_NO As Boolean = False

    ''' <summary>
    ''' Evaluated when the module initialises; FindSystemTimeZoneById throws
    ''' TimeZoneNotFoundException if the id is not found on the system.
    ''' </summary>
    Public myTimeZone As TimeZoneInfo = TimeZoneInfo.FindSystemTimeZoneById("Tokyo Standard Time")

    ' ==============================
    ' =====　ストリートビュー =====
    Public Const STREETVIEW_EXTERNAL As Boolean = False
    Public Const STREETVIEW_INTERNAL As Boolean = True
    ''' <summary>
    ''' External mode is the default, since STREETVIEW_EXTERNAL is False.
    ''' </summary>
    Public Const DEFAULT_STREETVIEW_MODE As Boolean = STREETVIEW_EXTERNAL

    ' ==============================
    ' =====　地図表示コントロール =====
    ' ----- トラック表示フラグ
    Public TRACK_PEN_WIDTH As Integer = 5
    Public TRACK_PEN_COLOR As Color = Color.Red
    Public ReadOnly DEFAULT_FIND_COLOR As Color = ColorTranslator.FromHtml("#FFFF00")
    Public Const VIEW_MARKER_YES As Boolean = True
    Public Const VIEW_MARKER_NO As Boolean = False
    Public Const VIEW_TRACK_YES As Boolean = True
    Public Const VIEW_TRACK_NO As Boolean = False
    Public Const VIEW_CURSOR_YES As Boolean = True
    Public Const VIEW_CURSOR_NO As Boolean = False
    Public Const STREETVEW_SYNC_RETRY As Integer = 100
    ' ----- 地図編集中フラグ
    Public flgEDIT_NO As Boolean = True
    ' ----- 地図透過色
    Public MAP_TRANSPARENT_COLOR As Color = Color.White
    ' ----- オンラインマップ透過マップサイズ
    Public MAP_ALPHA As Integer = 128

    ' ----- 地図初期出力座標
    Public ReadOnly DEFAULT_POS As PointLatLng = New PointLatLng(35.68114, 139.767061)

    ' ===============================
    ' =====　地図プロバイダー　=====
    Public Const DEFAULT_MAP_PROVIDER As Integer = 0
    ''' <summary>
    ''' Starts as a copy of DefaultOn.
    ''' </summary>
    Public MapOnlineParam As T_MAP_ONLINE_PARAMS _
        = T_MAP_ONLINE_PARAMS.DefaultOn ' ** オンライン表示時の初期値　**

    ' ==========================
    ' =====　リストビュー　=====
    '### RV(Linestring)には#0～n & Label & Desc までの列が存在 ###
    Public ReadOnly LVW_COL_NAMES As String() = _
    {"", "No", "Time", "Latitude", "Longitude", "Elevation(m)", "Speed(km/h)", "Distance(m)",
     "Gap(m)", "Slope(%)", "Heading", "Heart Rate(bpm)", "Cadence(rpm)", "Power(W)",
     "Air Temp(C)", "Label", "Description", "Photo"}
    Public Const LVW_COL_OFS As Integer = 1
    ''' <summary>
    ''' Column indices match positions in LVW_COL_NAMES: 0 is the unnamed check column, 1 is No, and
    ''' so on up to 16, Description. Photo, at 17, lies past LVW_LAST.
    ''' </summary>
    Public Const LVW_CHK As Integer = 0
    Public Const LVW_NO As Integer = 1
    Public Const LVW_TIME As Integer = 2
    Public Const LVW_LATI As Integer = 3
    Public Const LVW_LONG As Integer = 4
    Public Const LVW_ELEV As Integer = 5
    Public Const LVW_SPED As Integer = 6
    Public Const LVW_DIST As Integer = 7
    Public Const LVW_DGAP As Integer = 8
    Public Const LVW_SLOP As Integer = 9
    Public Const LVW_HEAD As Integer = 10
    Public Const LVW_HR As Integer = 11
    Public Const LVW_CAD As Integer = 12
    Public Const LVW_PWR As Integer = 13
    Public Const LVW_ATMP As Integer = 14
    Public Const LVW_LABL As Integer = 15
    Public Const LVW_DESC As Integer = 16
    Public Const LVW_LAST As Integer = LVW_DESC
    ' ==== リストビューの列幅(デフォルト)
    Public Const LVW_COL_WIDTH_ZERO As Integer = 0
    Public Const LVW_COL_WIDTH_TYP050 As Integer = 50
    Public Const LVW_COL_WIDTH_TYP100 As Integer = 100
    Public Const LVW_COL_WIDTH_TYP150 As Integer = 150
    Public Const LVW_COL_WIDTH_TYP200 As Integer = 200
    Public Const LVW_COL_WIDTH_TYP300 As Integer = 300
    Public Const LVW_COL_WIDTH_TYP400 As Integer = 400
    Public Const LVW_COL_WIDTH_PHOTOLINK As Integer = 40
    Public Const LVW_COL_WIDTH_SENSOR As Integer = 80

    ''' <summary>
    ''' Returns the header text for a column index, or Nothing for an index out of range or a blank
    ''' name, so index 0 gives Nothing.
    ''' </summary>
    Public Function ColName(ByVal idx As Integer) As String
        If idx < 0 OrElse idx >= LVW_COL_NAMES.Length Then Return Nothing
        Dim name As String = LVW_COL_NAMES(idx)
        If String.IsNullOrWhiteSpace(name) Then Return Nothing
        Return name
    End Function

    ' ==============================
    ' =====　ファイル保存　Command =====

    ' ----- トラックの繰り返しの保存
    Public Const SAVE_ALL As Integer = -1

    ' ----- GPXポイントフラグ
    Public Const GPX_UPDATE_YES As Boolean = True
    Public Const GPX_UPDATE_NO As Boolean = False

    Public Const AUTO_MAX_ZOOM As Integer = 18

    'INFO: FILE_SAVE_ALLは廃止後方再定義不可
    Public Const FILE_SAVE_GPX As Integer = 1
    Public Const FILE_SAVE_GPX_EXTENDED As Integer = 2
    Public Const FILE_SAVE_CSV As Integer = 3

    ''' <summary>
    ''' Clear options for opening a map: yes is 1, no is -1 and auto is 0.
    ''' </summary>
    Public Const MAP_OPEN_CLEAR_YES As Integer = 1
    Public Const MAP_OPEN_CLEAR_NO As Integer = -1
    Public Const MAP_OPEN_CLEAR_AUTO As Integer = 0

    ''' <summary>
    ''' MAP_MODE_NONE is -1, so it cannot collide with the real modes 0 to 2.
    ''' </summary>
    Public Const MAP_MODE_VIEW As Integer = 0
    Public Const MAP_MODE_EDIT As Integer = 1
    Public Const MAP_MODE_EDITONE As Integer = 2
    Public Const MAP_MODE_NONE As Integer = -1

    ' ===============================
    ' =====　ListView  オーナー描画 列index =====

    Public Const LVW_ORY_OFS As Integer = 0
    Public Const LVW_ORY_NO As Integer = 0

    '(2025/12/02)
    Public Const LVW_ORY_COMMENT As Integer = 1
    '(2025/12/02)

    ' ===============================
    ' =====　更新コマンド =====
    Public Const EDIT_SET_START As Integer = 0
    Public Const EDIT_SET_END As Integer = 1

    ''' <summary>
    ''' Named Boolean arguments: each _YES or _ON constant below is True and each _NO or _OFF is
    ''' False.
    ''' </summary>
    Public Const UPDATE_YES As Boolean = True
    Public Const UPDATE_NO As Boolean = False

    Public Const EDIT_YES As Boolean = True
    Public Const EDIT_NO As Boolean = False

    Public Const EDIT_EX_YES As Boolean = True
    Public Const EDIT_EX_NO As Boolean = False

    Public Const EDIT_RENUMBER_YES As Boolean = True
    Public Const EDIT_RENUMBER_NO As Boolean = False

    Public Const EXPAND_YES As Boolean = True
    Public Const EXPAND_NO As Boolean = False

    Public Const LVW_SELECT_YES As Boolean = True
    Public Const LVW_SELECT_NO As Boolean = False

    Public Const OUT_CENTER_YES As Boolean = True
    Public Const OUT_CENTER_NO As Boolean = False

    Public Const ADD_BEFORE_CLEAR_YES As Boolean = True
    Public Const ADD_BEFORE_CLEAR_NO As Boolean = False

    Public Const MAP_CENTER_YES As Boolean = True
    Public Const MAP_CENTER_NO As Boolean = False

    Public Const EXCLUDE_ZERO_OFF As Boolean = False
    Public Const EXCLUDE_ZERO_ON As Boolean = True

    Public Const STATS_CALC_YES As Boolean = True
    Public Const STATS_CALC_NO As Boolean = False

    Public Const STATS_VIEW_YES As Boolean = True
    Public Const STATS_VIEW_NO As Boolean = False

    Public Const STREETVIEW_YES As Boolean = True
    Public Const STREETVIEW_NO As Boolean = False
    Public Const MULTI_REVERSE As Boolean = False


    Public Const OVERWRITE_APPEND_YES As Boolean = True
    Public Const OVERWRITE_APPEND_NO As Boolean = False

    Public Const BLANK_SLOPE_YES As Boolean = True
    Public Const BLANK_SLOPE_NO As Boolean = False
    '>>>202512<<<
    '          列インデックス定義
    '>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>
    '-------------------------------------------
    ' ==========================
    ' =====　データグリッド　=====


    Public Const DATAGRID_CLEAR As Integer = -1
    ''' <summary>
    ''' -1 means no selection, the same value as DATAGRID_CLEAR.
    ''' </summary>
    Public Const LISTVIEW_NO_SELECT As Integer = -1

    ' ===============================
    '>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>

    Public Const CALC_ELEV_NO As Boolean = False
    Public Const CALC_ELEV_YES As Boolean = True


    Public Const NUMBER_UPDATE_YES As Boolean = True
    Public Const NUMBER_UPDATE_NO As Boolean = False

    Public Const EDIT_NUM_YES As Boolean = True
    Public Const EDIT_NUM_NO As Boolean = False

    Public oldPhotoLinkFolder As String

    ' ===== メモ =====
    Public Const FMT_TIME As String = "yyyy-MM-dd HH:mm:ss.fff"
    ''' <summary>
    ''' Standard .NET numeric formats: F10 gives ten decimals for coordinates, F2 two decimals for
    ''' most values, and F1 and F3 one and three decimals.
    ''' </summary>
    Public Const FMT_LATI As String = "F10"
    Public Const FMT_LONG As String = "F10"
    Public Const FMT_ELEV As String = "F2"
    Public Const FMT_SPED As String = "F2"
    Public Const FMT_DIST As String = "F2"
    Public Const FMT_DGAP As String = "F2"
    Public Const FMT_SLOP As String = "F2"
    Public Const FMT_CAD As String = "F2"
    Public Const FMT_PWR As String = "F2"
    Public Const FMT_ATMP As String = "F2"
    Public Const FMT_HEAD As String = "F1"
    Public Const FMT_TIM_GHOST As String = "F3"
    Public Const FMT_SEC As String = "F2"
    Public Const FMT_DIST_CHART As String = "F2"

    ' ==== アップデートフラグ定数 ( UpdatePointsListViewStatistics )　の機能を部品化
    '       必要に応じ追加すること。
    Public Const UPDATE_GAP As UInteger = &H1 ' Gap更新
    Public Const UPDATE_DIST As UInteger = &H2 ' Distance更新
    Public Const UPDATE_SPEED As UInteger = &H4 ' 速度(km/h)更新
    Public Const UPDATE_HEADING As UInteger = &H8 ' Heading更新
    Public Const UPDATE_SLOPE As UInteger = &H10 ' 標高加算処理
    ''' <summary>
    ''' UPDATE_ALL is &amp;H1F, the OR of the five bits from &amp;H1 to &amp;H10.
    ''' </summary>
    Public Const UPDATE_ALL As UInteger = &H1F ' 全て(Elevation加算処理は含まない)

    ' RV書き込み動作モード
    Public Const WRITE_TAG_ONLY As Integer = 0
    Public Const WRITE_WITH_RENDER As Integer = 1

    ' スロープ計算動作モード
    Public Const SLOPE_PASS_ALL As Integer = 0
    Public Const SLOPE_PASS_SKIP As Integer = 1

    ' ===== ZOOM追加 ADD Marker
    Public Const ADDMAP_NONE = 0
    ''' <summary>
    ''' Button codes 1 to 3 and click codes 1 to 2 are separate groups that reuse the same values;
    ''' each constant's type comes from its literal.
    ''' </summary>
    Public Const ADDMAP_LEFT_BUTTON = 1
    Public Const ADDMAP_RIGHT_BUTTON = 2
    Public Const ADDMAP_MIDDLE_BUTTON = 3
    Public Const ADDMAP_SINGLE_CLICK = 1
    Public Const ADDMAP_DOUBLE_CLICK = 2

    ' ===== スロープ計算定数 =====
    ' --- スムージングウィンドウサイズ（前後2点を平均）
    Public Const SLOPE_SMOOTH_WINDOW As Integer = 5

    ' --- データ欠落とみなす時間間隔（秒）
    Public Const SLOPE_GAP_THRESHOLD As Double = 0.1

    Public Const SLOPE_INTERVAL_DISTANCE As Double = 0.1 ' 単位 (km)
    Public Const SLOPE_GRADE_SEGMENT_MIN_DISTANCE_M As Double = 100.0

    ' === スロープ計算モード（App設定連動）============
    Public Const SLOPE_MODE_NONE As Integer = 0
    Public Const SLOPE_MODE_RAW As Integer = 1
    Public Const SLOPE_MODE_SMOOTH As Integer = 2
    Public Const SLOPE_MODE_DISTANCE As Integer = 3
    Public Const SLOPE_MODE_SEGMENT As Integer = 4
    Public Const SLOPE_MODE_CHART As Integer = 5
    Public Const SLOPE_MODE_EXTERNAL As Integer = 6    ' 標準
    ' === スロープ計算定数（既存追記）＝＝＝＝

    Public Const SLOPE_CHART_DISTANCE_M As Double = 500.0
    Public Const SLOPE_CHART_SAMPLE_INTERVAL_M As Double = 100.0
    Public Const SLOPE_CHART_GRADE_DISPLAY_INTERVAL_M As Double = 500.0
    Public Const SLOPE_CHART_GRADE_SMOOTH_WIDTH_M As Double = 900.0
    Public Const SLOPE_CHART_SMOOTH_DISTANCE_M As Double = 900.0   ' 旧互換

    ' ==========================
    ' =====　画像プレビュー指定パラメータ　=====
    Public PreViewParam As T_PREVIEWPARAMS
    Public LABEL_PHOTO_LINK As String

    Public _skipApply As Boolean
    Public exiftoolPath As String
    Public exiftoolUse As Boolean
    Public photoPreload As Boolean


    ' Missing Photo Link 標準METAデータ
    Public Const DEFAULT_PHOTOLINK_ERR_MSG As String = "Photo link is not set."

    ' 調整結果データ
    Public GhostHudDataList As List(Of T_GHOST_HUD_DATA)

    Public Const INTERPOLATION_OFF As Integer = 0

    ' (2025/01/17) コントロール
    Public Const GHOST_HUD_MASK_LATI As UInteger = &H1          ' 表示項目マスク(緯度)
    Public Const GHOST_HUD_MASK_LONG As UInteger = &H2          ' 表示項目マスク(経度)
    Public Const GHOST_HUD_MASK_ELEV As UInteger = &H4          ' 表示項目マスク(標高)
    Public Const GHOST_HUD_MASK_SPED As UInteger = &H8          ' 表示項目マスク(速度)
    Public Const GHOST_HUD_MASK_DIST As UInteger = &H10         ' 表示項目マスク(加算距離)
    Public Const GHOST_HUD_MASK_HEAD As UInteger = &H20         ' 表示項目マスク(方位)
    Public Const GHOST_HUD_MASK_EDIF As UInteger = &H40         ' 表示項目マスク(標高差(ゴースト - ベース))
    Public Const GHOST_HUD_MASK_DDIF As UInteger = &H80         ' 表示項目マスク(距離差(ゴースト - ベース))
    Public Const GHOST_HUD_MASK_SDIF As UInteger = &H100        ' 表示項目マスク(速度差(ゴースト - ベース))
    Public Const GHOST_HUD_MASK_PDIF As UInteger = &H200        ' 表示項目マスク(位置差)
    Public Const GHOST_HUD_MASK_TYPE As UInteger = &H400        ' 表示項目マスク(ゴーストタイプ)
    Public Const GHOST_HUD_MASK_TDIF As UInteger = &H800        ' 表示項目マスク(時間差(ゴースト - ベース))
    Public Const GHOST_HUD_MASK_DST As UInteger = &H1000        ' 表示項目マスク(残距離)
    Public Const GHOST_HUD_MASK_TIM As UInteger = &H2000        ' 表示項目マスク(残時間)
    ''' <summary>
    ''' Fourteen masks are defined above, one bit each from &amp;H1 to &amp;H2000, and GhostHudMask
    ''' combines them with OR.
    ''' </summary>
    Public Const GHOST_HUD_MASK_MAX As Integer = 14             ' 表示項目マスク(最大項目数)
    Public GhostHudMask As UInteger = 0                         ' 表示項目マスク

    ''' <summary>
    ''' HUD_FMT_ values are literal sample texts named after HUD fields, not .NET format specifiers
    ''' like the FMT_ constants.
    ''' </summary>
    Public Const HUD_FMT_NO As String = "000000"
    Public Const HUD_FMT_DATE As String = "YYYY-MM-DD"
    Public Const HUD_FMT_TIME As String = "HH:MM:SS.000"
    Public Const HUD_FMT_LATI As String = "123.1234567890"
    Public Const HUD_FMT_LONG As String = "123.1234567890"
    Public Const HUD_FMT_ELEV As String = "1234.00 m"
    Public Const HUD_FMT_SPED As String = "12345.00 km/h"
    Public Const HUD_FMT_DIST As String = "12345678 m"
    Public Const HUD_FMT_GAP As String = "12345678 m"
    Public Const HUD_FMT_SLOP As String = "123.00 %"
    Public Const HUD_FMT_HR As String = "123 bpm"
    Public Const HUD_FMT_CAD As String = "123.00 rpm"
    Public Const HUD_FMT_PWR As String = "1234.00 W"
    Public Const HUD_FMT_ATMP As String = "-123.00 C"
    Public Const HUD_FMT_HEAD As String = "ABC"
    Public Const HUD_FMT_LABL As String = "12345678901234"
    Public Const HUD_FMT_PHOT As String = "12345678.123"
    Public Const HUD_FMT_EDIF As String = "+1234.00 m"
    Public Const HUD_FMT_DDIF As String = "+12345678 m"
    Public Const HUD_FMT_TDIF As String = "+12345678.00 s"
    Public Const HUD_FMT_TGAP As String = "12345678 m"


End Module
