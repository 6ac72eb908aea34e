' Walks through a list of GPS points held in a ListView, either scrolling the map only or showing
' each point in Google Maps Street View inside a pair of stacked WebView2 controls. StartPlayback
' sets up a walk, and each call to PlaybackTickCore shows one point and raises
' PlaybackIndexChanged so the owner can move its own display. In Street View mode the hidden view
' preloads the next point while the visible one shows the current point, and the two swap on every
' tick. A WinForms timer driven by the WalkWaitEvent state machine paces Street View steps with
' progress updates, while map-only mode runs an async loop that stops through a cancellation
' token. A request generation counter drops WebView2 navigations that finish after the views were
' cleared, and both views share one cached CoreWebView2Environment.
Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms

Public Class frmWalk
    Public MainForm As frmMain

    ''' <summary>
    ''' Set by the owner before the application ends; FormClosing then lets the form close instead
    ''' of hiding it, and MapOnlyPlaybackLoop leaves its loop when it sees this flag.
    ''' </summary>
    Public isAppExit As Boolean = False   '終了指示がされているか

    Private isLoaded As Boolean = False
    ''' <summary>
    ''' Becomes True in the Shown handler, after the window has been displayed once.
    ''' </summary>
    Public isRdy As Boolean = False

    Public TitleMe As String
    ''' <summary>
    ''' Milliseconds the UI thread sleeps in SetActiveFace between making the new face visible and
    ''' hiding the old one.
    ''' </summary>
    Public Const FACE_SAFE_TIME As Integer = 50

    Private TITLEMSG As TitleManager
    Private cts As CancellationTokenSource
    ''' <summary>
    ''' True until the first Shown event; while it is True a user close skips the confirmation
    ''' dialog, and WalkHidden passes True.
    ''' </summary>
    Private is1st As Boolean = True
    ''' <summary>
    ''' The environment is kept once created; _wvEnvTask holds the creation in progress so every
    ''' caller awaits the same task, and EnsureWebViewReadyAsync resets it to Nothing after a
    ''' failure so the next call starts over.
    ''' </summary>
    Private _wvEnv As CoreWebView2Environment = Nothing
    Private _wvEnvTask As Task(Of CoreWebView2Environment) = Nothing
    ''' <summary>
    ''' Generation number for Street View navigations: ClearStreetView increments it, and LoadToFace
    ''' and NavigateSafe read it before awaiting WebView2 setup and skip their navigation if it has
    ''' changed since.
    ''' </summary>
    Private streetViewRequestId As Integer = 0

    'play mode
    Public Const PLAY_MANUAL As Boolean = True
    ''' <summary>
    ''' InzPlay treats PLAY_MANUAL as a zero interval, so each Play click steps once;
    ''' SetPlayModeCtrl treats True as "disable the main form's list, menu and map" and False as
    ''' "enable them again".
    ''' </summary>
    Public Const PLAY_AUTO As Boolean = False

    'レイアウト
    Private Const DEFAUT_WIDTH As Integer = 1030
    ''' <summary>
    ''' Starting size for the Street View layout. Load replaces it with the form's designed size,
    ''' and PanelViewChange replaces it with whatever size the Street View layout had when it was
    ''' left.
    ''' </summary>
    Private Const DEFAUT_HEIGHT As Integer = 1134
    Private frmWidth As Integer = DEFAUT_WIDTH                                '通常スペック時のフォーム幅
    Private frmHeight As Integer = DEFAUT_HEIGHT                              '通常スペック時のフォーム高さ
    ''' <summary>
    ''' True while the Street View layout is applied; PanelViewChange saves the window size only
    ''' when it is leaving that layout.
    ''' </summary>
    Private isStreetViewLayout As Boolean = False

    Private cntIntv As Integer          '再生カウンタ
    ''' <summary>
    ''' Every row index used by playback refers to this list; a row's Tag must be a
    ''' frmMain.T_GPX_LISTITEM for its coordinates and heading to be read.
    ''' </summary>
    Public Property SourceListView As ListView = Nothing
    Public Property LatColumnIndex As Integer = LVW_LATI
    Public Property LonColumnIndex As Integer = LVW_LONG
    ''' <summary>
    ''' Playback settings. StartPlayback and UpdateParam fill them from the numeric controls, which
    ''' hold seconds; the interval and photo delay are stored here in milliseconds.
    ''' </summary>
    Public Property StepEvery As Integer = 1
    Public Property PlaybackIntervalMs As Integer = 3000
    Public Property Pitch As Double = 0
    Public Property Fov As Double = 90
    Public Property NearSkipMeters As Double = 0
    Public Property PhotoDelayMs As Double = 0
    'ws

    Private ReadOnly webviews As New List(Of WebView2)
    ''' <summary>
    ''' Index into webviews of the face that is visible, 0 or 1. BuildViewStack sets it to 1, so the
    ''' first tick of a walk swaps to face 0, which StartPlaybackCore has just loaded.
    ''' </summary>
    Private _activeFace As Integer = 1

    ''' <summary>
    ''' A WinForms timer, so Tick runs on the UI thread. It only paces the wait between Street View
    ''' steps, and WalkWaitEvent sets its Interval before each start and each tick.
    ''' </summary>
    Private WithEvents playbackTimer As New System.Windows.Forms.Timer

    ''' <summary>
    ''' States and events of the WalkWaitEvent machine. WALK_WAIT_PROGRESS_INTERVAL is both the
    ''' longest timer tick in milliseconds and the factor that turns the seconds in the numeric
    ''' controls into milliseconds.
    ''' </summary>
    Private Const WAIT_IDLE As Integer = 0
    Private Const WAIT_RUNNING As Integer = 1
    Private Const WAIT_EVENT_START As Integer = 0
    Private Const WAIT_EVENT_TICK As Integer = 1
    Private Const WAIT_EVENT_CANCEL As Integer = 2
    Private Const WALK_WAIT_PROGRESS_INTERVAL As Integer = 1000
    ''' <summary>
    ''' Progress of the current wait: total and elapsed milliseconds, the progress step reached and
    ''' the number of steps. All four go back to 0 when a wait ends or is cancelled.
    ''' </summary>
    Private walkWaitState As Integer = WAIT_IDLE
    Private walkWaitTotalMs As Integer = 0
    Private walkWaitElapsedMs As Integer = 0
    Private walkWaitStep As Integer = 0
    Private walkWaitTotal As Integer = 0
    Private prgTextWW As String = "Pausing before next Street View action..."


    Public isPlaying As Boolean = False
    ''' <summary>
    ''' currIdx is the row on screen, -1 before the first tick of a walk. nextIdxBuf is the row the
    ''' next tick will show, already loaded into the hidden face in Street View mode. walkStartIdx
    ''' is the first row of the walk and the start of the stats range.
    ''' </summary>
    Private currIdx As Integer = -1
    Private nextIdxBuf As Integer = -1
    Private walkStartIdx As Integer = 0

    ''' <summary>
    ''' The constructor's value decides whether Load builds the WebView2 pair; after that,
    ''' chkStreetView_CheckedChanged keeps it equal to the checkbox.
    ''' </summary>
    Private UseStreetView As Boolean = False

    Private Const MODE_WALK_NORMAL As Integer = 0
    Private Const MODE_WALK_STREETVIEW As Integer = 1

    ''' <summary>
    ''' Largest photo delay requested since it was last consumed; WaitPhotoDelayAsync takes it
    ''' through ConsumePhotoDelay, which sets it back to 0.
    ''' </summary>
    Private reqPhotoDelayMs As Integer = 0

    ''' <summary>
    ''' Per-control tables for UiModeController.CtrlModeChange, indexed by MODE_WALK_NORMAL and
    ''' MODE_WALK_STREETVIEW. The two tables differ only in the last flag for nudWalkPitch,
    ''' nudWalkFOV and chkWalkSTVReverse.
    ''' </summary>
    Private Shared ReadOnly CtrlParam As UiModeController.T_CTRLTBL()() = {
        New UiModeController.T_CTRLTBL() {
            New UiModeController.T_CTRLTBL("lblWalkNearSkip", "", False, False, False),
            New UiModeController.T_CTRLTBL("nudWalkNearSkip", "", False, False, False),
            New UiModeController.T_CTRLTBL("nudWalkStep", "", True, False, True),
            New UiModeController.T_CTRLTBL("nudWalkInterval", "", True, False, True),
            New UiModeController.T_CTRLTBL("nudWalkPitch", "", True, False, False),
            New UiModeController.T_CTRLTBL("nudWalkFOV", "", True, False, False),
            New UiModeController.T_CTRLTBL("nudWalkPhotoDelay", "", True, False, True),
            New UiModeController.T_CTRLTBL("chkWalkSTVReverse", "", True, False, False)
        },
        New UiModeController.T_CTRLTBL() {
            New UiModeController.T_CTRLTBL("lblWalkNearSkip", "", False, False, False),
            New UiModeController.T_CTRLTBL("nudWalkNearSkip", "", False, False, False),
            New UiModeController.T_CTRLTBL("nudWalkStep", "", True, False, True),
            New UiModeController.T_CTRLTBL("nudWalkInterval", "", True, False, True),
            New UiModeController.T_CTRLTBL("nudWalkPitch", "", True, False, True),
            New UiModeController.T_CTRLTBL("nudWalkFOV", "", True, False, True),
            New UiModeController.T_CTRLTBL("nudWalkPhotoDelay", "", True, False, True),
            New UiModeController.T_CTRLTBL("chkWalkSTVReverse", "", True, False, True)
        }
    }

    ''' <summary>
    ''' Stores the main form, the source list and the Street View choice. The WebView2 controls are
    ''' not made here: Load calls BuildViewStack, which reads the UseStreetView value set in this
    ''' constructor.
    ''' </summary>
    Public Sub New(ByVal main As frmMain, Optional ByVal lvw As ListView = Nothing, Optional ByVal useSV As Boolean = False)
        MyBase.New()
        InitializeComponent()
        ' KeyPreview lets the form see Escape before the focused control does, so KeyDown and
        ' KeyUp can forward it to EscapeKeyManager.
        Me.KeyPreview = True
        Me.AutoScaleMode = AutoScaleMode.Dpi

        'コントロール個別初期化
        CM.InitNumeric(nudWalkNearSkip, DEFAULT_WALK_NEAR_MIN, DEFAULT_WALK_NEAR_MAX, DEFAULT_WALK_NEAR)
        CM.InitNumeric(nudWalkStep, DEFAULT_WALK_STEP_MIN, DEFAULT_WALK_STEP_MAX, DEFAULT_WALK_STEP)
        CM.InitNumeric(nudWalkInterval, DEFAULT_WALK_INTV_MIN, DEFAULT_WALK_INTV_MAX, DEFAULT_WALK_INTV)
        CM.InitNumeric(nudWalkPitch, DEFAULT_WALK_PICH_MIN, DEFAULT_WALK_PICH_MAX, DEFAULT_WALK_PICH)
        CM.InitNumeric(nudWalkFOV, DEFAULT_WALK_FOV_MIN, DEFAULT_WALK_FOV_MAX, DEFAULT_WALK_FOV)
        CM.InitNumeric(nudWalkPhotoDelay, DEFAULT_WALK_DLAY_MIN, DEFAULT_WALK_DLAY_MAX, DEFAULT_WALK_DLAY)

        Me.UseStreetView = useSV

        Me.SourceListView = lvw
        Me.TitleMe = Me.Text
        ' Made here, not in Load: the main form sets the title while this window is still hidden.
        TITLEMSG = New TitleManager(Me, TitleMe, "")
        Me.MainForm = main

    End Sub

    Public Sub UpdateTitle(msg As String)
        TITLEMSG.UpdateTitle(msg, TitleManager.TITLE_UPDATE, False)
    End Sub


    ''' <summary>
    ''' isLoaded is set before PanelViewChange runs, so later layout switches may save the window
    ''' size. Setting Checked raises CheckedChanged only when the value changes, so PanelViewChange
    ''' is also called directly to apply the layout in every case.
    ''' </summary>
    Private Sub frmWalk_Load(sender As Object, e As EventArgs) Handles Me.Load
        Me.BuildViewStack()
        isLoaded = True
        frmWidth = Me.Width                                         '通常スペック時のフォーム幅
        frmHeight = Me.Height                                       '通常スペック時のフォーム高さ

        chkStreetView.Checked = Me.UseStreetView

        PanelViewChange(chkStreetView.Checked)

    End Sub

    ''' <summary>
    ''' Does nothing when Street View is off. Otherwise it disposes any old views, then creates two
    ''' hidden WebView2 controls docked on top of each other in pnlView, each reporting
    ''' NavigationCompleted. It ends by making face 1 visible; no face is cleared because the active
    ''' face does not change.
    ''' </summary>
    Private Sub BuildViewStack()
        If Not Me.UseStreetView Then Exit Sub                                                                       ' 空の画面用

        For Each webview In webviews
            Try
                webview.Dispose()
            Catch
            End Try
        Next
        webviews.Clear()
        pnlView.Controls.Clear()

        ' 新しい WebView2 を生成
        For i As Integer = 0 To 1
            Dim webview = New WebView2() With {
                .Dock = DockStyle.Fill,
                .DefaultBackgroundColor = Color.Black,
                .Visible = False
            }
            AddHandler webview.NavigationCompleted, AddressOf WebView_NavigationCompleted
            pnlView.Controls.Add(webview)
            webviews.Add(webview)
        Next

        _activeFace = 1
        SetActiveFace(_activeFace)

    End Sub

    ''' <summary>
    ''' Any positive value selects face 1 and anything else selects face 0. The other face is
    ''' hidden, and the face that was active before is blanked so it can take the next point. With
    ''' fewer than two views it shows an error and changes nothing.
    ''' </summary>
    Private Sub SetActiveFace(face As Integer)
        ' 0=Front, 1=Back  を想定（それ以外が来ても安全側に丸め）
        If webviews.Count < 2 Then
            CM.ErrMsg("WebView is not available.", "")
            Exit Sub
        End If
        Dim f As Integer = If(face > 0, 1, 0)
        Dim prev = _activeFace
        ' --- レイアウトを凍結して、確定してから一気に通す ---
        pnlView.SuspendLayout()

        ' 対象を前面へ出してから、もう一方を非表示
        If f = 0 Then
            ' The target is made visible before the other face is hidden, with a FACE_SAFE_TIME
            ' pause in between.
            webviews(0).Visible = True
            Thread.Sleep(FACE_SAFE_TIME)
            webviews(1).Visible = False
        Else
            webviews(1).Visible = True
            Thread.Sleep(FACE_SAFE_TIME)
            webviews(0).Visible = False
        End If
        webviews(f).BringToFront()

        ' 論理インデックスも更新
        _activeFace = f

        ' Clearing only on a real change keeps ShowStreetViewInternal, which passes the face that
        ' is already active, from blanking the page it has just navigated.
        If prev <> f Then
            If prev >= 0 AndAlso prev < webviews.Count Then
                ClearFace(prev)
            End If
        End If

        pnlView.ResumeLayout()
        pnlView.Refresh()
    End Sub


    Public Sub StartPlayback(pStepEvery As Integer, pintervalMs As Integer, ppitch As Double,
                         pfov As Double, pnearSkipM As Double, pDelayMs As Double, Optional pstartIndex As Integer = -1)                       '再生開始

        CM.DebOut($"[WLK][STA][PLY][STP:{pStepEvery.ToString}][INT:{pintervalMs.ToString}][PCH:{ppitch.ToString}][FOV:{pfov.ToString}][NER:{pnearSkipM.ToString}][UDX:{pstartIndex.ToString}]", CM.LVL_DEBUG)

        ' Inputs are clamped before use: a step of 0 becomes 1, negative interval, near-skip and
        ' delay become 0, and a FOV of 150 becomes 120.
        StepEvery = Math.Max(1, pStepEvery)
        PlaybackIntervalMs = Math.Max(0, pintervalMs)
        Pitch = ppitch
        Fov = Math.Max(10.0R, Math.Min(120.0R, pfov))
        NearSkipMeters = Math.Max(0.0R, pnearSkipM)
        PhotoDelayMs = Math.Max(0.0R, pDelayMs)

        ClearFace(0)
        ClearFace(1)

        ' A value of -1 starts from the first selected row, or from row 0 when nothing is
        ' selected.
        Dim startIdx As Integer = ResolveStartIndex(pstartIndex)
        StartPlaybackCore(startIdx)
    End Sub

    ''' <summary>
    ''' Clamps the start index into the list, records it as the walk start for UpdateWalkStats and
    ''' shows the first point at once. Without Street View the loop in MapOnlyPlaybackLoop drives playback. With
    ''' Street View the timed wait drives it, and an interval of 0 leaves stepping to ManualTick.
    ''' </summary>
    Private Sub StartPlaybackCore(startIdx As Integer)

        If GetItemCount(Me.SourceListView) > 0 Then

            ' Ends any wait left over from an earlier walk before the timer is used again.
            WalkWaitEvent(WAIT_EVENT_CANCEL, 0)
            EnsureViewStack()

            currIdx = -1
            ' The start is clamped into the list: a start of 250 in a 100-row list becomes 99.
            nextIdxBuf = Math.Max(0, Math.Min(GetItemCount(Me.SourceListView) - 1, startIdx))
            walkStartIdx = nextIdxBuf
            ' Preloads the start point into face 0, which is the face the first tick swaps to when
            ' face 1 is active.
            If chkStreetView.Checked Then LoadToFace(0, nextIdxBuf)

            ' Removing the handler before adding it keeps one subscription when walks are started
            ' again and again.
            RemoveHandler EscapeKeyManager.EscapePressed, AddressOf EscapeKeyManager_EscapePressed
            AddHandler EscapeKeyManager.EscapePressed, AddressOf EscapeKeyManager_EscapePressed


            isPlaying = True
            SetPlayingUI(True)

            ' Street View shows the first point at once; map-only playback shows it on the first
            ' pass of MapOnlyPlaybackLoop.
            If UseStreetView Then PlaybackTickCore()

            If Not UseStreetView Then
                CM.DebOut("[WLK][STV]][MAP]ONLY", CM.LVL_DEBUG)
                MapOnlyPlaybackLoop(Me.PlaybackIntervalMs)                                      'マップスクロール
                Exit Sub
            End If

            ' A zero interval, which InzPlay passes in manual mode, starts no wait, so later steps
            ' come only from ManualTick.
            If Me.PlaybackIntervalMs > 0 Then
                WalkWaitEvent(WAIT_EVENT_START, Me.PlaybackIntervalMs)

            End If
        End If
    End Sub


    ''' <summary>
    ''' Safe to call when nothing is playing. It stops the map-only loop through its token, ends any
    ''' wait, restores the buttons and title, and enables the main form's controls again.
    ''' PlaybackTickCore calls it after the last row.
    ''' </summary>
    Public Sub StopPlayback()

        RemoveHandler EscapeKeyManager.EscapePressed, AddressOf EscapeKeyManager_EscapePressed
        cts?.Cancel()
        WalkWaitEvent(WAIT_EVENT_CANCEL, 0)

        SetPlayingUI(False)
        SetPlayModeCtrl(PLAY_AUTO)
        isPlaying = False
    End Sub

    ''' <summary>
    ''' One step of a walk. It promotes nextIdxBuf to currIdx, swapping faces in Street View mode so
    ''' the preloaded point appears, and raises PlaybackIndexChanged. After the last row it stops;
    ''' otherwise it chooses the next row and, in Street View mode, starts loading it into the face
    ''' that has just been hidden.
    ''' </summary>
    Private Sub PlaybackTickCore()
        CM.DebOut("[WLK][TIC][IN ]", CM.LVL_DEBUG)
        Dim count As Integer = GetItemCount(Me.SourceListView)
        ' An empty or missing list ends the walk at once, raising PlaybackCompleted before
        ' stopping.
        If count <= 0 Then
            RaiseEvent PlaybackCompleted()
            Me.StopPlayback()
            Exit Sub
        End If

        Dim lastindex As Integer = count - 1

        If Not UseStreetView Then
            If (nextIdxBuf >= 0) Then
                currIdx = nextIdxBuf
            End If
        Else
            ' ===== 表示中の面とは反対側を使用 =====
            Dim f As Integer = 1 - Me._activeFace
            ' The face opposite the active one is the one LoadToFace filled on the previous tick;
            ' showing it also blanks the face that is being left.
            If (nextIdxBuf >= 0) Then
                SetActiveFace(f)
                currIdx = nextIdxBuf
            End If

        End If
        ' ビュー更新は「LISTVIEW UI」スレッドから

        If Me.currIdx >= 0 Then
            RaiseEvent PlaybackIndexChanged(Me.currIdx)
        End If

        ' With 100 rows, currIdx 99 completes and stops the walk; row 99 has still been reported
        ' by PlaybackIndexChanged above.
        If Me.currIdx >= lastindex Then
            RaiseEvent PlaybackCompleted()
            ' 最終件表示を終えたら停止
            Me.StopPlayback()
            Exit Sub
        End If

        ' GetNextDisplayIndex applies the step and the near-skip. The check after it makes sure
        ' the walk moves forward by at least step1 rows if the returned row is not after currIdx.
        Dim step1 As Integer = Math.Max(1, Me.StepEvery)
        Dim nextIdx As Integer = Me.GetNextDisplayIndex(Me.currIdx, lastindex, step1, Me.NearSkipMeters)
        If (nextIdx <= currIdx AndAlso currIdx < lastindex) Then
            nextIdx = Math.Min(lastindex, currIdx + step1)
        End If

        ' After the swap above, 1 - _activeFace is the hidden face, so the next point loads out of
        ' sight while the current one stays on screen.
        If Me.UseStreetView Then
            ' ===== 表示中の面とは反対側を使用 =====
            Dim f As Integer = 1 - Me._activeFace
            Me.LoadToFace(f, nextIdx)
        End If
        Me.nextIdxBuf = nextIdx
        CM.DebOut("[WLK][TIC][OUT]", CM.LVL_DEBUG)
    End Sub

    ''' <summary>
    ''' PlaybackIndexChanged passes the row to show, WalkHidden passes is1st when the user closes
    ''' the window, and StreetViewEnabledChanged follows every toggle of the checkbox.
    ''' </summary>
    Public Event PlaybackIndexChanged(index As Integer)
    Public Event PlaybackCompleted()
    Public Event WalkHidden(flg As Boolean)
    Public Event StreetViewEnabledChanged(enabled As Boolean)


    ''' <summary>
    ''' Subscribed during a walk by StartPlaybackCore and removed by StopPlayback and FormClosed;
    ''' Escape stops playback only while a walk is running.
    ''' </summary>
    Private Sub EscapeKeyManager_EscapePressed(sender As Object, e As EventArgs)
        'ESCAPE SW HIT!!!
        If Me.isPlaying Then
            CM.DebOut("[ESC][WLK][REQ]", CM.LVL_DEBUG)
            StopPlayback()
        End If

    End Sub

    ''' <summary>
    ''' Escape key presses and releases are passed on to EscapeKeyManager, which raises
    ''' EscapePressed for the handler above.
    ''' </summary>
    Private Sub frmWalk_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then
            EscapeKeyManager.NotifyEscapeKeyDown()
        End If
    End Sub

    Private Sub frmWalk_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp
        If e.KeyCode = Keys.Escape Then
            EscapeKeyManager.NotifyEscapeKeyUp()
        End If
    End Sub

    ''' <summary>
    ''' Refuses to start when the main form's list is empty and shows &lt;No Data&gt; in the title.
    ''' Holding Shift while clicking ticks chkWalkBoost, which SetPlayingUI shows as Boost in the
    ''' title.
    ''' </summary>
    Private Sub btnPlay_Click(sender As Object, e As EventArgs) Handles btnPlay.Click

        If MainForm.lvwGpx.Items.Count < 1 Then
            UpdateTitle("<No Data>")
            Exit Sub
        End If

        If (Control.ModifierKeys And Keys.Shift) = Keys.Shift Then
            chkWalkBoost.Checked = True
        Else
            chkWalkBoost.Checked = False
        End If
        Me.goPlay(Me.chkStreetView.Checked)
    End Sub

    ''' <summary>
    ''' Applies the Street View choice and locks the main form's controls when no walk is running
    ''' yet. While a walk runs, a second call only advances one point, which is how Play steps
    ''' through the walk in manual mode.
    ''' </summary>
    Public Sub goPlay(ByVal flgSV As Boolean)
        Me.chkStreetView.Checked = flgSV
        If Me.isPlaying = False Then Me.SetPlayModeCtrl(PLAY_MANUAL)
        Me.goPlayCore(flgSV)

    End Sub

    Private Sub goPlayCore(ByVal flg As Boolean)
        If Me.isPlaying = False Then
            Me.InzPlay(Me.chkPlayMan.Checked)
        Else
            Me.ManualTick()
        End If
    End Sub


    Private Sub btnStop_Click(sender As Object, e As EventArgs) Handles btnStop.Click
        StopPlayback()
    End Sub

    ''' <summary>
    ''' Returns the address loaded in the active face, or an empty string when that face has no
    ''' initialised CoreWebView2.
    ''' </summary>
    Public Function GetCurrentGoogleMapsUrl() As String
        If _activeFace < 0 OrElse _activeFace >= webviews.Count Then Return ""

        Dim wv As WebView2 = webviews(_activeFace)
        If wv Is Nothing OrElse wv.IsDisposed OrElse wv.CoreWebView2 Is Nothing Then Return ""

        Return wv.CoreWebView2.Source
    End Function

    ''' <summary>
    ''' The control holds seconds, so 5 becomes 5000 ms, with a floor of 1. Changes are ignored
    ''' during playback, so a running walk keeps its interval.
    ''' </summary>
    Private Sub nudInterval_ValueChanged(sender As Object, e As EventArgs) Handles nudWalkInterval.ValueChanged
        If Not isPlaying Then Me.PlaybackIntervalMs = Math.Max(1, CInt(nudWalkInterval.Value) * WALK_WAIT_PROGRESS_INTERVAL)
    End Sub

    ''' <summary>
    ''' Unchecking blanks both faces first. The panel, layout and UseStreetView then follow the new
    ''' state, and EnsureViewStack builds the WebView2 pair if Street View was turned on without
    ''' one.
    ''' </summary>
    Private Sub chkStreetView_CheckedChanged(sender As Object, e As EventArgs) Handles chkStreetView.CheckedChanged
        If chkStreetView.Checked = False Then Me.ClearStreetView()

        Me.pnlView.Visible = chkStreetView.Checked
        Me.UseStreetView = chkStreetView.Checked
        PanelViewChange(chkStreetView.Checked)
        Me.EnsureViewStack()

        RaiseEvent StreetViewEnabledChanged(chkStreetView.Checked)
    End Sub


    ''' <summary>
    ''' In manual mode Play stays enabled so it can step the walk; chkStreetView is enabled exactly
    ''' when Play is, and the parameter panel is locked while running. The title gains Boost when
    ''' the walk was started with Shift and is reset on stop.
    ''' </summary>
    Private Sub SetPlayingUI(running As Boolean)
        If btnPlay IsNot Nothing AndAlso chkPlayMan.Checked = False Then
            btnPlay.Enabled = Not running        ' 再生などのボタン
        End If
        If btnStop IsNot Nothing Then
            btnStop.Enabled = running            ' 停止ボタン
        End If
        Me.chkStreetView.Enabled = btnPlay.Enabled
        If Me.pnlSVparam IsNot Nothing Then
            Me.pnlSVparam.Enabled = Not running
        End If
        'TITLE
        If running Then
            If chkWalkBoost.Checked = True Then
                Me.TITLEMSG.SetFixedTitles($"{Me.TitleMe} Boost! ", "")
            End If
        Else
            Me.TITLEMSG.SetFixedTitles($"{Me.TitleMe}", "")
        End If
    End Sub


    ''' <summary>
    ''' An explicit index is clamped into the list, so 7 in a 5-row list gives 4. An empty list
    ''' gives 0.
    ''' </summary>
    Private Function ResolveStartIndex(startIndex As Integer) As Integer

        Dim count As Integer = GetItemCount(Me.SourceListView)
        If count <= 0 Then Return 0

        If startIndex >= 0 Then
            Return Math.Max(0, Math.Min(startIndex, count - 1))
        End If

        If Me.SourceListView IsNot Nothing AndAlso Me.SourceListView.SelectedIndices IsNot Nothing AndAlso Me.SourceListView.SelectedIndices.Count > 0 Then
            Return Me.SourceListView.SelectedIndices(0)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Builds a Google Maps panorama URL. Coordinates use G17 with invariant culture, so they keep
    ''' full precision and use a decimal point in every locale. The heading is brought into 0–360
    ''' and the FOV clamped to 10–120; both, and the pitch, keep one decimal.
    ''' </summary>
    Public Function BuildStreetViewUrl(lat As Double, lon As Double, heading As Double, pitch As Double, fov As Double) As String

        CM.DebOut($"[WLK][STV][URL][Lat:{lat}][Lon:{lon}][Heading:{heading}][Pitch:{pitch}][Fov:{fov}]", CM.LVL_DEBUG)

        Dim latStr As String = lat.ToString("G17", CultureInfo.InvariantCulture)
        Dim lonStr As String = lon.ToString("G17", CultureInfo.InvariantCulture)
        ' VB Mod keeps the sign of the dividend, so 360 is added before a second Mod: -90 gives
        ' -90, then 270, then 270; 370 gives 10, then 370, then 10.
        Dim headingStr As String = ((heading Mod 360.0R + 360.0R) Mod 360.0R).ToString("F1", CultureInfo.InvariantCulture)
        Dim pitchStr As String = pitch.ToString("F1", CultureInfo.InvariantCulture)
        Dim fovStr As String = Math.Max(10.0R, Math.Min(120.0R, fov)).ToString("F1", CultureInfo.InvariantCulture)
        Dim url As String = $"https://www.google.com/maps/@?api=1&map_action=pano&viewpoint={latStr},{lonStr}&heading={headingStr}&pitch={pitchStr}&fov={fovStr}"

        CM.DebOut($"[WLK][STV][URL][{url}]", CM.LVL_DEBUG)
        Return url
    End Function


    ''' <summary>
    ''' Starts at currIdx + step, capped at lastIndex. When nearMeters is above 0 it then moves
    ''' forward one row at a time while the candidate lies closer than nearMeters to the current
    ''' point. For example, with current 10, step 2 and near 5: row 12 at 3 m is skipped, and row 13
    ''' at 8 m is returned. A row without coordinates ends the scan at that row.
    ''' </summary>
    Private Function GetNextDisplayIndex(currIdx As Integer, lastIndex As Integer,
                                         stepEvery As Integer, nearMeters As Double) As Integer

        Dim step1 As Integer = Math.Max(1, stepEvery)
        Dim nextIdx As Integer = Math.Min(lastIndex, currIdx + step1)

        If nearMeters <= 0 Then
            ' 近傍スキップなし
            Return nextIdx
        End If

        Dim curLat As Double, curLon As Double
        ' Without the current point's coordinates no distance can be measured, so the plain step
        ' result is returned.
        If Not TryGetLatLon(Me.SourceListView, currIdx, curLat, curLon) Then
            Return nextIdx
        End If

        While nextIdx < lastIndex
            Dim tarLat As Double, tarLon As Double
            If Not TryGetLatLon(Me.SourceListView, nextIdx, tarLat, tarLon) Then Exit While
            If GeoDistance.GetDistanceMeters(curLat, curLon, tarLat, tarLon) >= nearMeters Then
                Exit While
            End If
            nextIdx += 1
        End While

        Return Math.Min(lastIndex, nextIdx)
    End Function

    ''' <summary>
    ''' Clamps the row and the walk start into the list. It passes that range to the stats form when
    ''' the form is shown, or when flg forces it, and puts a one-based range in the title: start 4
    ''' and row 9 give Start:5 Now.10. When no stats are built the title gets an empty text.
    ''' Exceptions are swallowed so the caller is never interrupted.
    ''' </summary>
    Public Sub UpdateWalkStats(currentIdx As Integer, Optional flg As Boolean = False)
        CM.DebOut($"[WLK][STS][IDX:{currentIdx}][FLG:{flg}]", CM.LVL_DEBUG)
        Dim strTitle As String = ""
        Try
            If Me.SourceListView Is Nothing Then Exit Sub
            Dim safeIdx As Integer = Math.Max(0, Math.Min(currentIdx, Me.SourceListView.Items.Count - 1))
            Dim safeStartIdx As Integer = Math.Max(0, Math.Min(walkStartIdx, safeIdx))
            Dim view = MainForm.statsForm

            CM.DebOut($"[WLK][STS][WLK][START:{safeStartIdx}][END:{safeIdx}][SHOW:{view.isShow()}]", CM.LVL_DEBUG)

            ' BeginInvoke moves the build onto the stats form's thread when the caller is on
            ' another one.
            If (view IsNot Nothing AndAlso view.isShow() AndAlso Not view.IsDisposed AndAlso view.IsHandleCreated) OrElse flg = True Then
                If view.InvokeRequired Then
                    view.BeginInvoke(Sub() view.BuildStats_Walk(Me.SourceListView, safeStartIdx, safeIdx, flg))
                Else
                    view.BuildStats_Walk(Me.SourceListView, safeStartIdx, safeIdx, flg)
                End If
                strTitle = $"Start:{(safeStartIdx + 1).ToString} Now.{(safeIdx + 1).ToString}"
            End If

        Catch
            ' 例外で処理を止めない
        End Try

        TITLEMSG.UpdateTitle(strTitle, TitleManager.TITLE_UPDATE, False)

    End Sub

    ''' <summary>
    ''' The walk's start and current row, clamped as UpdateWalkStats does. False while the window
    ''' is hidden or before the walk has shown its first point.
    ''' </summary>
    Public Function GetStatsWalkRange(ByRef firstIdx As Integer, ByRef lastIdx As Integer) As Boolean
        ' Example: walkStartIdx 8 and currIdx 5 give lastIdx 5 and firstIdx 5, because the start
        ' is capped at the current row.
        Dim n As Integer = GetItemCount(Me.SourceListView)
        If Not Me.Visible OrElse currIdx < 0 OrElse n <= 0 Then Return False
        lastIdx = Math.Min(currIdx, n - 1)
        firstIdx = Math.Max(0, Math.Min(walkStartIdx, lastIdx))
        Return True
    End Function


    ''' <summary>
    ''' Copies the numeric controls into the playback properties, turning the interval and photo
    ''' delay from seconds into milliseconds with a floor of 1. The single-point views call it so
    ''' they use the current pitch and FOV.
    ''' </summary>
    Public Sub UpdateParam()

        Me.StepEvery = Math.Max(1, CInt(nudWalkStep.Value))
        Me.PlaybackIntervalMs = Math.Max(1, CInt(nudWalkInterval.Value) * WALK_WAIT_PROGRESS_INTERVAL)
        Me.Pitch = CDbl(nudWalkPitch.Value)
        Me.Fov = CDbl(nudWalkFOV.Value)
        Me.NearSkipMeters = CDbl(nudWalkNearSkip.Value)
        Me.PhotoDelayMs = Math.Max(1, CInt(nudWalkPhotoDelay.Value) * WALK_WAIT_PROGRESS_INTERVAL)

    End Sub

    ''' <summary>
    ''' Shows one row outside a walk. It returns False during playback, for internal mode with
    ''' Street View unchecked, and for a row out of range. External mode opens the default browser
    ''' and still returns False. It returns True only when the active face was navigated.
    ''' </summary>
    Public Function StreetViewIndex(index As Integer, internal As Boolean, Optional ByVal ForcedView As Boolean = False) As Boolean
        'feeder 
        ' リストの指定行をストリートビューで表示する
        ' 内部モード： WebView2で在れば、WebView2内に表示
        ' 外部モード： 外部ブラウザでStreetViewを表示する
        If Me.isPlaying Then Return False
        Me.UpdateParam()

        ' --- 表示OFFのときは内部モードを無効にする ---
        If internal AndAlso Not chkStreetView.Checked Then Return False

        Dim n As Integer = GetItemCount(Me.SourceListView)
        If n <= 0 OrElse index < 0 OrElse index >= n Then Return False

        Dim lat As Double, lon As Double
        ' Internal mode without a WebView2 pair only raises PlaybackIndexChanged; ForcedView ticks
        ' chkStreetView, whose handler builds the views for later calls.
        If Not internal Then
            ' --- 外部ブラウザ表示 ---
            Dim svUrl As String = Me.BuildStreetViewUrlForIndex(index)
            If Not String.IsNullOrEmpty(svUrl) Then
                ExternalBrowserModule.OpenInDefaultBrowser(svUrl)
            End If
            Return False
        Else
            ' --- ここから内部処理（sv指定時） ---
            If Not Me.UseStreetView OrElse webviews.Count <= 0 Then
                ' 内部WebView2を持っていない場合はイベント通知のみ行う
                ' ※この場合で採用された場合は、WebView2が生成されたことになる

                If ForcedView Then chkStreetView.Checked = True

                RaiseEvent PlaybackIndexChanged(index)
                Return False
            End If

            If Not TryGetLatLon(Me.SourceListView, index, lat, lon) Then Return False

            Dim heading As Double = 0.0R
            ' A row without a heading leaves 0; ShowStreetViewInternal applies the reverse
            ' setting.
            Call Me.TryGetHeadingDegrees(Me.SourceListView, index, heading)
            If Me.ShowStreetViewInternal(lat, lon, heading) = False Then Return False

            ' --- 表示を正式に更新 ---
            RaiseEvent PlaybackIndexChanged(index)

            Return True
        End If


    End Function

    ''' <summary>
    ''' Shows any coordinates on the active face without changing currIdx or raising events. It is
    ''' refused during playback, with Street View unchecked, or when there are no views.
    ''' </summary>
    Public Function StreetViewLatLon(lat As Double, lon As Double, heading As Double) As Boolean
        ' AND連携からの連携呼び出し

        If Me.isPlaying Then Return False
        Me.UpdateParam()

        ' --- 表示OFFのときは内部モードを無効にする ---
        If Not chkStreetView.Checked Then Return False

        ' QuickViewのときは内旦処理
        ' 内部WebView2を持っていない場合はイベント通知のみ行う
        ' ※この場合で採用された場合は、WebView2が生成されたことになる
        If Not Me.UseStreetView OrElse webviews.Count <= 0 Then Return False
        ' アクティブな面を使ってそのまま即時表示（currIdx変更やイベント発火はしない）
        Return Me.ShowStreetViewInternal(lat, lon, heading)

    End Function

    ''' <summary>
    ''' Turns the heading by 180° when reverse is checked, so 270 becomes 90. It navigates the
    ''' active face and re-applies that face. It always returns True, because the navigation itself
    ''' runs asynchronously in NavigateSafe.
    ''' </summary>
    Private Function ShowStreetViewInternal(lat As Double, lon As Double, heading As Double) As Boolean
        ' 内部用のローンデックス指定からの内部コール
        ' 指定されたLat/Lonをアクティブな面の内部WEBVIEW2でストリートビュー表示する
        Dim useHeading As Double = heading
        If chkWalkSTVReverse.Checked Then useHeading = (useHeading + 180.0R) Mod 360.0R

        Dim face As Integer = Me._activeFace
        Dim url As String = Me.BuildStreetViewUrl(lat, lon, useHeading, Me.Pitch, Me.Fov)
        Me.NavigateSafe(webviews(face), url)
        Me.SetActiveFace(face)
        Return True
    End Function


    ''' <summary>
    ''' Returns Nothing for a row out of range or without coordinates. The reverse checkbox is not
    ''' applied here, unlike GetStreetViewHeading.
    ''' </summary>
    Private Function BuildStreetViewUrlForIndex(idx As Integer) As String
        ' 指定されたIndexからGoogleMapを表示させる。
        ' 表示はリクエストのみで外部ブラウザでURLを拾わせて、外部ブラウザでGoogleMapを表示する。

        Dim n As Integer = GetItemCount(Me.SourceListView)
        If idx < 0 OrElse idx >= n Then Return Nothing

        Dim lat As Double, lon As Double
        If Not TryGetLatLon(Me.SourceListView, idx, lat, lon) Then Return Nothing

        Dim heading As Double = 0.0R
        Call Me.TryGetHeadingDegrees(Me.SourceListView, idx, heading)
        Return Me.BuildStreetViewUrl(lat, lon, heading, Me.Pitch, Me.Fov)
    End Function

    Private Sub btnTick_Click(sender As Object, e As EventArgs)
        Me.ManualTick()
    End Sub

    ''' <summary>
    ''' Reads all walk settings from the controls, turning seconds into milliseconds: an interval of
    ''' 3 becomes 3000. Manual mode sets the interval to 0, so no timed wait starts and each Play
    ''' click steps. The walk starts from the selected row.
    ''' </summary>
    Public Sub InzPlay(ByVal flgPlayMode As Boolean)
        ' --- UI から初期値を取得 ---
        Dim stepEvery As Integer = Math.Max(1, CInt(nudWalkStep.Value))
        Dim intervalMs As Integer = Math.Max(1, CInt(nudWalkInterval.Value) * WALK_WAIT_PROGRESS_INTERVAL)
        Dim pitchDeg As Double = CDbl(nudWalkPitch.Value)
        Dim fov As Double = CDbl(nudWalkFOV.Value)
        Dim nearM As Double = CDbl(nudWalkNearSkip.Value)
        Dim DelayMs As Integer = Math.Max(1, CInt(nudWalkPhotoDelay.Value) * WALK_WAIT_PROGRESS_INTERVAL)
        If flgPlayMode = PLAY_MANUAL Then intervalMs = 0

        ' --- プレイバック開始（Tickは内部でWalkWaitに吸わせる） ---
        StartPlayback(stepEvery, intervalMs, pitchDeg, fov, nearM, DelayMs, -1)
    End Sub

    ''' <summary>
    ''' While playing it runs one tick; otherwise it only cancels a pending wait.
    ''' </summary>
    Public Sub ManualTick()
        If Me.isPlaying = False Then
            ' マニュアル時の次インデックス計算：Tick 内部で StepEvery/nearスキップを適用
            WalkWaitEvent(WAIT_EVENT_CANCEL, 0)
            Exit Sub
        End If
        '１ステップ進めて表示更新

        ' --- 内部エンジンの 1tick を実行 ---
        Me.PlaybackTickCore()
    End Sub

    Private Sub pnlView_SizeChanged(sender As Object, e As EventArgs) Handles pnlView.SizeChanged

    End Sub

    ''' <summary>
    ''' Switches between the two layouts after cancelling any wait. The Street View layout is
    ''' resizable, restores the saved size and raises the interval minimum to
    ''' DEFAULT_WALK_INTV_MIN_SV. The normal layout has a fixed border, fits the client area to the
    ''' two control panels and lowers the minimum.
    ''' </summary>
    Private Sub PanelViewChange(ByVal flgStreetView As Boolean)
        ' チェックボックスによる表示モード変更
        CM.DebOut($"[WLK][MOD][CHG:{flgStreetView}]", CM.LVL_DEBUG)
        WalkWaitEvent(WAIT_EVENT_CANCEL, 0)
        Me.SuspendLayout()
        If flgStreetView Then
            ' StreetView表示時のフォームサイズ
            Me.pnlView.Visible = True
            Me.FormBorderStyle = FormBorderStyle.Sizable
            Me.MaximizeBox = False
            Me.MinimizeBox = False

            UiModeController.CtrlModeChange(MODE_WALK_STREETVIEW, CtrlParam, Me, Nothing, True)

            Me.Size = New Size(Me.frmWidth, Me.frmHeight)
            ' The value is lifted first so that it is never below the new minimum when the minimum
            ' is raised.
            If nudWalkInterval.Value < DEFAULT_WALK_INTV_MIN_SV Then
                nudWalkInterval.Value = DEFAULT_WALK_INTV_MIN_SV
            End If

            nudWalkInterval.Minimum = DEFAULT_WALK_INTV_MIN_SV
            isStreetViewLayout = True
        Else
            If isLoaded Then

                If Me.isStreetViewLayout Then
                    ' StreetView表示全画面時のフォームサイズを保存
                    ' 設定の呼び出し時に、通常スペックのフォームサイズを保存しないために必要
                    frmWidth = Me.Width
                    frmHeight = Me.Height

                End If
            End If

            ' 通常スペック表示時のフォームサイズを保存
            Me.pnlView.Visible = False
            Me.FormBorderStyle = FormBorderStyle.FixedSingle
            Me.MaximizeBox = False
            Me.MinimizeBox = False

            UiModeController.CtrlModeChange(MODE_WALK_NORMAL, CtrlParam, Me, Nothing, True)
            ' The normal layout is as wide as both control panels and as tall as pnlSVControl.
            Me.ClientSize = New Size(pnlSVControl.Width + pnlSVparam.Width, pnlSVControl.Height)
            nudWalkInterval.Minimum = DEFAULT_WALK_INTV_MIN
            isStreetViewLayout = False

        End If

        Me.ResumeLayout()
        Me.Refresh()
    End Sub


    ''' <summary>
    ''' Returns the Street View window size: the current size when that layout is on, otherwise the
    ''' one saved when it was last left.
    ''' </summary>
    Public Function GetLayoutSize() As Size
        If Me.chkStreetView.Checked Then Return Me.Size
        Return New Size(frmWidth, frmHeight)
    End Function


    ''' <summary>
    ''' Called when Street View is unchecked, when the window is hidden and when the application
    ''' closes.
    ''' </summary>
    Public Sub ClearStreetView()
        ' 念のため「世代」を進めておく（遅れてくる非同期コールバック無効化）
        Interlocked.Increment(streetViewRequestId)

        ClearFace(0)
        ClearFace(1)
    End Sub

    ''' <summary>
    ''' Stops any load and shows a blank black page. Invalid indexes, disposed views and views whose
    ''' CoreWebView2 is not yet initialised are left as they are, and errors are ignored.
    ''' </summary>
    Public Sub ClearFace(face As Integer)
        If face < 0 OrElse face >= webviews.Count Then Exit Sub
        CM.DebOut($"[WLK][CLR][WEB][FCE:{face.ToString}]", CM.LVL_DEBUG)
        Dim wv As WebView2 = webviews(face)
        Try
            If wv Is Nothing Then Return
            If wv.IsDisposed Then Return

            ' --- 保険：CoreWebView2 が有効になった後なら直接クリア ---
            If wv.CoreWebView2 IsNot Nothing Then
                wv.CoreWebView2.Stop()
                wv.CoreWebView2.NavigateToString("<html><head><meta charset='utf-8'></head><body style=""margin:0;background:black;""></body></html>")
            End If
        Catch
            ' 何もしない
        End Try
    End Sub

    ''' <summary>
    ''' Only logs which face finished navigating; IndexOf gives -1 for a view no longer in the list.
    ''' </summary>
    Private Sub WebView_NavigationCompleted(sender As Object, e As Microsoft.Web.WebView2.Core.CoreWebView2NavigationCompletedEventArgs)
        Dim wv = DirectCast(sender, WebView2)
        Dim face As Integer = webviews.IndexOf(wv)
        CM.DebOut($"[WLK][STV][NAV][CMP][FCE:{face}]", CM.LVL_DEBUG)

    End Sub

    ''' <summary>
    ''' From now on a user close asks for confirmation.
    ''' </summary>
    Private Sub frmWalk_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Me.isRdy = True
        is1st = False
        CM.DebOut($"[WLK][FRM][Form:{Me.ClientSize}]", CM.LVL_DEBUG)

    End Sub

    Public Function isShow() As Boolean
        Return Me.Visible
    End Function

    ''' <summary>
    ''' Application-level closes (isAppExit or the listed reasons) stop playback, blank the views
    ''' and let the form close. A user close hides the form instead: it asks for confirmation except
    ''' before the first Shown, turns Street View off, unchecks the main menu item and raises
    ''' WalkHidden, so the form object survives. Any other reason closes the form.
    ''' </summary>
    Private Sub frmWalk_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Dim reason As CloseReason = e.CloseReason


        CM.DebOut($"[FRM][CLO][ING][WLK]", CM.LVL_INFO)
        ' アプリケーションが閉じられる場合
        If isAppExit OrElse
           reason = CloseReason.ApplicationExitCall OrElse
           reason = CloseReason.FormOwnerClosing OrElse
           reason = CloseReason.MdiFormClosing OrElse
           reason = CloseReason.TaskManagerClosing OrElse
           reason = CloseReason.WindowsShutDown Then

            ' 何かする場合はここに記述
            Dim parentName As String = If(Me.Owner Is Nothing, "Nothing", Me.Owner.Name)
            CM.DebOut("[FRM][CLO][WLK] isAppExit=" & isAppExit.ToString() & " CloseReason=" & reason.ToString() & " Owner=" & parentName, CM.LVL_INFO)
            ' ★ touch を止めて WebView をクリアしてから閉じる
            StopPlayback()
            ClearStreetView()
            ' Windowsのセッションを終了するインスタンスをクリア
            e.Cancel = False
            Exit Sub

        ElseIf reason = CloseReason.UserClosing Then
            CM.DebOut($"[FRM][CLO][WLK][×]", CM.LVL_INFO)
            ' ユーザーによる閉じる操作の場合
            ' キャンセルしてリンク表示だけをOFFにする
            If is1st = False Then
                ' Declining the confirmation cancels the close and leaves the window visible.
                If ConfirmDialogs.ConfirmClose() = False Then
                    ' キャンセル選択時は何もしない
                    e.Cancel = True
                    Exit Sub
                End If
            End If

            ' ウィンドウを閉じないかつ表示も行わない（消える）
            e.Cancel = True
            Me.Hide()

            ' Unchecking raises CheckedChanged, which already blanks both faces; when it is
            ' already unchecked they are blanked directly.
            If chkStreetView.Checked = True Then
                chkStreetView.Checked = False
            Else
                Me.ClearStreetView()
            End If

            ' 閉じるボタンでウインドウが閉じないように設定
            MainForm.mnuMapWalk.Checked = False

            ' イベントを通知
            RaiseEvent WalkHidden(is1st)
        Else
            ' その他の閉じる操作の場合
            ' アプリケーション終了: 閉じる操作を許可する
            CM.DebOut($"[FRM][CLO][WLK]", CM.LVL_INFO)
            e.Cancel = False

        End If
    End Sub

    ''' <summary>
    ''' Drops the Escape subscription and clears the main form's walkForm reference once the form is
    ''' really closed.
    ''' </summary>
    Private Sub frmWalk_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        ' フォームが完全に閉じられた後の処理
        RemoveHandler EscapeKeyManager.EscapePressed, AddressOf EscapeKeyManager_EscapePressed
        MainForm.walkForm = Nothing
        CM.DebOut($"[FRM][CLO][END][WLK]", CM.LVL_INFO)

    End Sub

    ''' <summary>
    ''' Setting Checked runs chkStreetView_CheckedChanged only when the value actually changes.
    ''' </summary>
    Public Sub ChangeStreetView(flg As Boolean)
        ' MAIN側からの内部ステータスの変更（連動）
        ' チャックボックスの初期値セットを想定
        chkStreetView.Checked = flg
        CM.DebOut($"[WLK][flg:{flg}][chkStreetView:{chkStreetView.Checked}]", CM.LVL_DEBUG)

    End Sub

    ''' <summary>
    ''' Blocks the calling thread in one-second sleeps for the time in nudWalkInterval, reporting
    ''' progress after each sleep: a value of 3 gives three sleeps. A value of 0 gives totalMs 1 and
    ''' zero steps, so it returns at once.
    ''' </summary>
    Public Sub StreetViewWait()
        Dim totalMs As Integer = CInt(Me.nudWalkInterval.Value) * WALK_WAIT_PROGRESS_INTERVAL
        If totalMs < 1 Then totalMs = 1


        Dim stepMs As Integer = WALK_WAIT_PROGRESS_INTERVAL
        Dim total As Integer = totalMs \ stepMs
        Dim pgsTXT As String = "Pausing before next Street View action..."

        ProgressHub.PROGRESS_BEGIN(pgsTXT, False, "MAIN", False)
        For step_ As Integer = 0 To total - 1
            Thread.Sleep(stepMs)  ' ステップ待機
            ProgressHub.PROGRESS_UPDATEEX(step_ + 1, total, pgsTXT, 1, False, "MAIN", False, 100)
        Next
        ProgressHub.PROGRESS_END(pgsTXT, False, "MAIN", False)

    End Sub

    ''' <summary>
    ''' Blanks both faces and enables or disables the Street View checkbox.
    ''' </summary>
    Public Sub StreetViewMode(ByVal mode As Boolean)
        Me.ClearStreetView()
        Me.chkStreetView.Enabled = mode

    End Sub

    ''' <summary>
    ''' Builds a Google Maps search URL with invariant-culture coordinates, so the decimal separator
    ''' is a point in every locale.
    ''' </summary>
    Public Function BuildGoogleMapSearchUrl(lat As Double, lon As Double) As String

        Dim latStr As String = lat.ToString(CultureInfo.InvariantCulture)
        Dim lonStr As String = lon.ToString(CultureInfo.InvariantCulture)

        Return "https://www.google.com/maps/search/?api=1&query=" & latStr & "," & lonStr
    End Function

    ''' <summary>
    ''' Builds a Google Maps URL for a 2D map centred on the point, at zoom 17 unless another zoom
    ''' is given.
    ''' </summary>
    Public Function BuildGoogleMapViewUrl(lat As Double, lon As Double,
                                          Optional zoom As Integer = 17) As String
        Dim latStr As String = lat.ToString(CultureInfo.InvariantCulture)
        Dim lonStr As String = lon.ToString(CultureInfo.InvariantCulture)

        ' Google Maps の「中心座標＋ズーム、2D地図」表示
        Return $"https://www.google.com/maps/@{latStr},{lonStr},{zoom}z"
    End Function

    ''' <summary>
    ''' Outside a walk, it updates the stats for the row, opens the row in a Google Maps search in
    ''' the default browser and raises PlaybackIndexChanged. The stats update runs before the range
    ''' check; UpdateWalkStats clamps the row itself.
    ''' </summary>
    Public Function GoogleMapIndex(index As Integer) As Boolean
        'feeder 
        ' リストの指定行をGoogleMapで表示する
        ' 外部ブラウザでGoogleMapを表示する。
        If Me.isPlaying Then Return False

        ' エアプレイ用
        '二重発火対応
        UpdateWalkStats(index, False)

        Me.UpdateParam()


        Dim n_ As Integer = GetItemCount(Me.SourceListView)
        If n_ <= 0 OrElse index < 0 OrElse index >= n_ Then Return False

        Dim pLat As Double, pLon As Double
        If Not TryGetLatLon(Me.SourceListView, index, pLat, pLon) Then Return False

        If Not OpenGoogleMapByLatLon(pLat, pLon) Then
            Return False
        End If

        ' --- 表示を正式に更新 ---
        RaiseEvent PlaybackIndexChanged(index)
        Return True
    End Function


    ''' <summary>
    ''' The same lookup for any list view, without stats or events; it returns False for an empty
    ''' list, a row out of range or a row without coordinates.
    ''' </summary>
    Public Function GoogleMapByListViewIndex(lvw As ListView, index As Integer) As Boolean
        Dim count As Integer = GetItemCount(lvw)

        If count <= 0 OrElse index < 0 OrElse index >= count Then
            Return (False)
        End If

        Dim lat As Double
        Dim lon As Double

        If Not TryGetLatLon(lvw, index, lat, lon) Then
            Return False
        End If

        Return OpenGoogleMapByLatLon(lat, lon)
    End Function

    ''' <summary>
    ''' Returns True once the browser call has been made; the result of opening the page is not
    ''' checked.
    ''' </summary>
    Private Function OpenGoogleMapByLatLon(lat As Double, lon As Double) As Boolean

        Dim url As String = Me.BuildGoogleMapSearchUrl(lat, lon)
        If String.IsNullOrEmpty(url) Then
            Return False
        End If

        Call ExternalBrowserModule.OpenInDefaultBrowser(url)

        Return True
    End Function

    ''' <summary>
    ''' A missing view, or one without items, counts as empty, so callers can range-check against 0.
    ''' </summary>
    Private Function GetItemCount(lvw As ListView) As Integer
        If lvw Is Nothing Then Return 0
        If lvw.Items Is Nothing Then Return 0

        Return lvw.Items.Count
    End Function

    ''' <summary>
    ''' Coordinates come from the row's Tag. On any failure it returns False with both outputs set
    ''' to 0, so callers may pass uninitialised variables.
    ''' </summary>
    Public Function TryGetLatLon(lvw As ListView, i As Integer, ByRef lat As Double, ByRef lon As Double) As Boolean
        lat = 0.0R
        lon = 0.0R

        ' 認識用LISTVIEWの存在チェック
        If lvw Is Nothing Then Return False
        If i < 0 OrElse i >= GetItemCount(lvw) Then Return False

        ' 座標取得
        Dim pt = TryCast(lvw.Items(i).Tag, frmMain.T_GPX_LISTITEM)
        If pt Is Nothing Then Return False

        lat = pt.Latitude
        lon = pt.Longitude
        Return True
    End Function

    ''' <summary>
    ''' Returns the row's heading with reverse applied: 30 becomes 210 when reverse is checked. A
    ''' row without a heading gives False and 0.
    ''' </summary>
    Public Function GetStreetViewHeading(index As Integer, ByRef heading As Double) As Boolean
        heading = 0.0R
        ' 既存の取得関数を呼び出す
        If Not TryGetHeadingDegrees(Me.SourceListView, index, heading) Then
            Return False
        End If

        ' --- 反転処理（ここに集約） ---
        If chkWalkSTVReverse.Checked Then heading = (heading + 180.0R) Mod 360.0R

        Return True
    End Function

    ''' <summary>
    ''' NaN marks a row without a recorded heading; it then returns False with heading 0.
    ''' </summary>
    Private Function TryGetHeadingDegrees(lvw As ListView, i As Integer, ByRef heading As Double) As Boolean
        heading = 0.0R
        If lvw Is Nothing Then Return False
        If i < 0 OrElse i >= GetItemCount(lvw) Then Return False

        Dim pt = TryCast(lvw.Items(i).Tag, frmMain.T_GPX_LISTITEM)
        If pt Is Nothing Then Return False

        If Double.IsNaN(pt.HeadingDeg) Then Return False
        heading = pt.HeadingDeg
        Return True

    End Function


    ''' <summary>
    ''' Shows Waiting... in the title during a wait and clears that text when it ends.
    ''' </summary>
    Private Sub WalkWait(ByVal flg As Boolean)
        If flg = True Then
            TITLEMSG.UpdateTitle("Waiting...", TitleManager.TITLE_UPDATE, True)
        Else
            TITLEMSG.UpdateTitle("", TitleManager.TITLE_UPDATE, False)
        End If
    End Sub


    ''' <summary>
    ''' Two-state machine for the timed pause between Street View steps. When idle, only START
    ''' counts: it records the total, counts one-second progress steps and starts the timer. When
    ''' running, TICK adds elapsed time, updates progress and shortens the last tick to the
    ''' remainder. Reaching the total, or CANCEL, runs the shared end block. Events that do not fit
    ''' the state are ignored, so cancelling when idle does nothing.
    ''' </summary>
    Private Sub WalkWaitEvent(
waitEvent As Integer,
tv As Integer)

        Dim endProc As Boolean = False

        Select Case walkWaitState

            Case WAIT_IDLE
                If waitEvent <> WAIT_EVENT_START Then Exit Sub

                ' --- 開始処理 ---
                walkWaitTotalMs = Math.Max(1, tv)
                walkWaitElapsedMs = 0
                walkWaitStep = 0
                ' Rounds up to whole seconds: 2500 ms gives 3 steps, and 1 ms gives 1.
                walkWaitTotal = Math.Max(
        1,
        (walkWaitTotalMs + WALK_WAIT_PROGRESS_INTERVAL - 1) \ WALK_WAIT_PROGRESS_INTERVAL
    )

                walkWaitState = WAIT_RUNNING

                Call WalkWait(True)
                Call ProgressHub.PROGRESS_BEGIN(prgTextWW, False, "MAIN", False)

                If walkWaitState = WAIT_RUNNING Then

                    playbackTimer.Interval =
            Math.Min(WALK_WAIT_PROGRESS_INTERVAL, walkWaitTotalMs)
                    playbackTimer.Start()
                    CM.DebOut($"[WLK][STV][TMR][TIK][STA][{walkWaitTotalMs.ToString}]", CM.LVL_DEBUG)

                End If

                Exit Sub

            Case WAIT_RUNNING

                Select Case waitEvent

                    Case WAIT_EVENT_TICK
                        ' --- 1 tick 進行 ---
                        walkWaitElapsedMs += playbackTimer.Interval
                        ' With 2500 ms the ticks last 1000, 1000 and 500 ms; after the third tick
                        ' elapsed equals the total, progress reads 3 of 3 and the wait ends.
                        walkWaitStep += 1

                        If walkWaitStep > walkWaitTotal Then
                            walkWaitStep = walkWaitTotal
                        End If

                        Call ProgressHub.PROGRESS_UPDATEEX(
                walkWaitStep, walkWaitTotal, prgTextWW, 1, False, "MAIN", False, 100
            )

                        ' 残り時間があれば次の tick を設定
                        If walkWaitElapsedMs < walkWaitTotalMs Then
                            playbackTimer.Interval =
                    Math.Min(
                        WALK_WAIT_PROGRESS_INTERVAL,
                        walkWaitTotalMs - walkWaitElapsedMs
                    )
                            Exit Sub
                        End If

                        ' 時間経過 → 終了
                        endProc = True

                    Case WAIT_EVENT_CANCEL
                        ' 外部からのキャンセル要求
                        endProc = True

                End Select
        End Select
        ' --- 終了処理（タイマー停止・状態リセット） ---
        If endProc Then
            ' The end block stops the timer before resetting the state, so no further tick starts
            ' against a wait that is over.
            playbackTimer.Stop()
            walkWaitState = WAIT_IDLE
            Call ProgressHub.PROGRESS_END(prgTextWW, False, "MAIN", False)
            Call WalkWait(False)
            walkWaitTotalMs = 0
            walkWaitElapsedMs = 0
            walkWaitStep = 0
            walkWaitTotal = 0
            If waitEvent = WAIT_EVENT_CANCEL Then
                CM.DebOut($"[WLK][STV][TMR][CNL]", CM.LVL_DEBUG)
            Else
                CM.DebOut($"[WLK][STV][TMR][STP]", CM.LVL_DEBUG)
            End If
        End If
    End Sub


    ''' <summary>
    ''' Passes each tick to the wait machine. Only when a wait has just ended and the walk is still
    ''' playing does it advance one point, wait any requested photo delay and start the next wait.
    ''' isPlaying is checked after each step, because the last row or Escape may have stopped the
    ''' walk meanwhile. A zero interval starts no further wait.
    ''' </summary>
    Private Async Sub playbackTimer_Tick(sender As Object, e As EventArgs) Handles playbackTimer.Tick

        If walkWaitState <> WAIT_RUNNING Then Exit Sub
        Call WalkWaitEvent(WAIT_EVENT_TICK, 0)
        If walkWaitState = WAIT_RUNNING OrElse isPlaying = False Then Exit Sub
        Call Me.PlaybackTickCore()

        If isPlaying = False Then Exit Sub
        ' Await gives control back to the message loop while the delay runs; the timer is stopped,
        ' so no new tick arrives during it.
        Await WaitPhotoDelayAsync(Nothing, True)

        If isPlaying = False OrElse PlaybackIntervalMs <= 0 Then Exit Sub

        Call Me.WalkWaitEvent(WAIT_EVENT_START, Math.Max(1, Me.PlaybackIntervalMs))

    End Sub

    ''' <summary>
    ''' The control holds seconds; changes are ignored during playback so a running walk keeps its
    ''' delay.
    ''' </summary>
    Private Sub nudWalkPhotoDelay_ValueChanged(sender As Object, e As EventArgs) Handles nudWalkPhotoDelay.ValueChanged
        If Not isPlaying Then Me.PhotoDelayMs = Math.Max(1, CInt(nudWalkPhotoDelay.Value) * WALK_WAIT_PROGRESS_INTERVAL)
    End Sub

    ''' <summary>
    ''' Only while playing, and only the largest request is kept: requests of 2000 and then 5000
    ''' before the next step leave 5000.
    ''' </summary>
    Public Sub RequestPhotoDelay()
        If isPlaying Then
            Dim waitMs As Integer = Math.Max(0, CInt(Me.PhotoDelayMs))
            If waitMs > 0 Then Me.reqPhotoDelayMs = Math.Max(Me.reqPhotoDelayMs, waitMs)
        End If

    End Sub

    ''' <summary>
    ''' Takes the pending delay and resets it, so each request delays at most one step.
    ''' </summary>
    Private Function ConsumePhotoDelay() As Integer
        Dim waitMs As Integer = Me.reqPhotoDelayMs
        Me.reqPhotoDelayMs = 0
        Return waitMs
    End Function

    ''' <summary>
    ''' Control and menu targets go through SetEnabled, which skips a missing target.
    ''' </summary>
    Private Sub SetPlayModeCtrl(ByVal flgPlay As Boolean)
        If flgPlay Then
            SetEnabled(MainForm.lvwGpx, False)
            SetEnabled(MainForm.mnuMain, False)
            SetEnabled(MainForm.mapForm, False)
        Else
            SetEnabled(MainForm.lvwGpx, True)
            SetEnabled(MainForm.mnuMain, True)
            SetEnabled(MainForm.mapForm, True)
        End If

    End Sub
    ''' <summary>
    ''' Accepts a Control or a ToolStripItem; any other type is ignored.
    ''' </summary>
    Private Sub SetEnabled(target As Object, enabled As Boolean)
        If target Is Nothing Then Exit Sub

        Dim ctrl As Control = TryCast(target, Control)
        If ctrl IsNot Nothing Then
            ctrl.Enabled = enabled
            Exit Sub
        End If

        Dim item As ToolStripItem = TryCast(target, ToolStripItem)
        If item IsNot Nothing Then
            item.Enabled = enabled
            Exit Sub
        End If

    End Sub


    ''' <summary>
    ''' True only when the form is not disposed, is visible and is not minimized.
    ''' </summary>
    Public Function Disp() As Boolean
        If Not Me Is Nothing AndAlso Not Me.IsDisposed AndAlso Me.Visible AndAlso Me.WindowState <> FormWindowState.Minimized Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Rebuilds the pair unless there are exactly two live views; does nothing while Street View is
    ''' off.
    ''' </summary>
    Private Sub EnsureViewStack()
        If Not Me.UseStreetView Then Exit Sub
        If webviews Is Nothing OrElse webviews.Count <> 2 OrElse webviews(0) Is Nothing OrElse webviews(0).IsDisposed _
        OrElse webviews(1) Is Nothing OrElse webviews(1).IsDisposed Then
            Me.BuildViewStack()
        End If

    End Sub

    ''' <summary>
    ''' When the runtime reports no available version it shows an install message and returns False,
    ''' and callers skip the navigation.
    ''' </summary>
    Private Function CheckWebView2Runtime() As Boolean
        Dim ver As String = CoreWebView2Environment.GetAvailableBrowserVersionString()
        If String.IsNullOrEmpty(ver) Then
            CM.ErrMsg("Microsoft Edge WebView2 Runtime is not installed." & vbCrLf &
              "Please install WebView2 Runtime and restart the app.", "")
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns the cached environment, or else the creation still in progress, or else starts one
    ''' with a user data folder under local application data named after the product. Both views
    ''' share this environment.
    ''' </summary>
    Private Function GetSharedWebViewEnvironmentAsync() As Task(Of CoreWebView2Environment)
        If _wvEnv IsNot Nothing Then
            Return Task.FromResult(_wvEnv)
        End If
        If _wvEnvTask IsNot Nothing Then
            Return _wvEnvTask
        End If

        Dim folder As String = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), Application.ProductName, "WebView2")
        ' The folder is created first so the environment creation finds it in place.
        System.IO.Directory.CreateDirectory(folder)

        _wvEnvTask = CoreWebView2Environment.CreateAsync(Nothing, folder, Nothing)
        Return _wvEnvTask
    End Function

    ''' <summary>
    ''' An Async Sub, so callers return at its first Await and do not wait for the page. It builds
    ''' the URL for the row, using the reverse-aware heading, initialises the view if needed and
    ''' navigates unless ClearStreetView ran during the await. Any face value above 0 means face 1,
    ''' and errors are shown as a message.
    ''' </summary>
    Private Async Sub LoadToFace(face As Integer, idx As Integer)
        ' Read before any await, so a ClearStreetView during setup marks this request as outdated.
        Dim reqId As Integer = streetViewRequestId
        CM.DebOut($"[WLK][STV][LOD][FCE:{face.ToString}][IDX:{idx.ToString}]", CM.LVL_DEBUG)
        If webviews.Count < 2 Then
            CM.ErrMsg("WebView is not ready.", "")
            Exit Sub
        End If

        Dim n As Integer = GetItemCount(Me.SourceListView)
        If n <= 0 OrElse idx < 0 OrElse idx >= n Then Exit Sub

        ' 表示用面インデックス (0/1) -> パネル上の物理WebView2インデックス(0/1)
        Dim wvIdx As Integer = If(face > 0, 1, 0)
        Dim wv As WebView2 = webviews(wvIdx)
        If wv Is Nothing OrElse wv.IsDisposed Then Exit Sub

        Dim lat As Double, lon As Double
        If Not TryGetLatLon(Me.SourceListView, idx, lat, lon) Then Exit Sub

        Dim heading As Double = 0.0R
        Call GetStreetViewHeading(idx, heading)

        Dim url As String = Me.BuildStreetViewUrl(lat, lon, heading, Me.Pitch, Me.Fov)

        Try
            If Not CheckWebView2Runtime() Then Exit Sub
            If Not Await EnsureWebViewReadyAsync(wv) Then Exit Sub

            ' await 後：世代チェック（もう要らないビューは触らない）
            If reqId <> streetViewRequestId Then Exit Sub

            ' wv は使っても安全（Dispose済みならCoreWebView2がNothingになる）
            If wv.CoreWebView2 Is Nothing Then Exit Sub
            wv.CoreWebView2.Navigate(url)
            CM.DebOut($"[WLK][STV][LOD][FCE:{wvIdx.ToString}][IDX:{idx.ToString}]", CM.LVL_DEBUG)

        Catch ex As Exception
            CM.ErrMsg("Failed to load Street View." & vbCrLf & ex.Message, "")
        End Try

    End Sub


    ''' <summary>
    ''' The same generation-guarded navigation as LoadToFace, for a URL already built;
    ''' ShowStreetViewInternal uses it for the active face.
    ''' </summary>
    Private Async Sub NavigateSafe(wv As WebView2, url As String)
        If wv Is Nothing OrElse wv.IsDisposed OrElse String.IsNullOrWhiteSpace(url) Then Exit Sub

        ' ================================
        ' ① Navigate 前：このタスク専用の世代を確定
        ' ================================
        Dim reqId As Integer = streetViewRequestId

        Try
            ' CoreWebView2 が未初期化なら初期化
            If Not CheckWebView2Runtime() Then Exit Sub
            If Not Await EnsureWebViewReadyAsync(wv) Then Exit Sub

            ' ================================
            ' ② Navigate 直前：世代チェック
            '    （遅れてきた呼び出しは捨てる）
            ' ================================
            If reqId <> streetViewRequestId Then Exit Sub

            If wv.CoreWebView2 Is Nothing Then Exit Sub

            ' 実際の Street View ロード
            wv.CoreWebView2.Navigate(url)

        Catch ex As Exception
            CM.ErrMsg("Failed to initialize WebView2." & vbCrLf & ex.Message, "")
        End Try

    End Sub

    ''' <summary>
    ''' Map-only playback. It is an Async Sub, so control returns to the caller at its first Await.
    ''' Each pass runs one tick, refreshes the map, waits any photo delay and then the interval,
    ''' until isPlaying turns False or the token is cancelled. Starting it cancels any earlier loop.
    ''' </summary>
    Public Async Sub MapOnlyPlaybackLoop(ByVal timMS As Integer)
        ' 前のタイマーを停止
        cts?.Cancel()
        cts = New CancellationTokenSource()
        Dim token As CancellationToken = cts.Token

        Try
            ' ループ条件を token によって制御
            Do While isPlaying AndAlso Not token.IsCancellationRequested
                If isAppExit Then
                    Exit Sub
                End If

                ' インデックス更新 & 地図スクロール
                Me.PlaybackTickCore()

                If Me.StepEvery > 0 Then
                    'GRID VIEWドット位置移動
                    If Me.MainForm.mapForm Is Nothing OrElse Me.MainForm.mapForm.GMC Is Nothing Then Exit Sub
                    Me.MainForm.mapForm.GMC.Refresh()
                End If

                Await WaitPhotoDelayAsync(token, False) ' CancellationToken を渡す

                ' インターバルの間キャンセルに対応
                If timMS > 0 Then
                    ' Task.Delay with the token throws TaskCanceledException when StopPlayback
                    ' cancels it, which the Catch below absorbs.
                    Await Task.Delay(timMS, token)
                End If
            Loop
        Catch ex As TaskCanceledException
            'キャンセル時の処理（何もしなくてOK）
        End Try
    End Sub


    ''' <summary>
    ''' Waits the pending photo delay in slices of up to 1000 ms, updating progress after each
    ''' slice: 2500 ms gives slices of 1000, 1000 and 500. The token is checked before each slice
    ''' but not passed to Task.Delay, so a cancel takes effect at the next slice. flgWait also shows
    ''' Waiting... in the title.
    ''' </summary>
    Private Async Function WaitPhotoDelayAsync(Optional ByVal token As CancellationToken = Nothing, Optional ByVal flgWait As Boolean = False) As Task

        Dim waitMs As Integer = Me.ConsumePhotoDelay()
        If waitMs <= 0 Then Exit Function

        Dim stepMs As Integer = WALK_WAIT_PROGRESS_INTERVAL
        Dim total As Integer = (waitMs + stepMs - 1) \ stepMs
        Dim pgsTXT As String = "Photo Delay"
        If flgWait = True Then WalkWait(True)
        Call ProgressHub.PROGRESS_BEGIN(pgsTXT, False, "MAP", False)

        Dim rest As Integer = waitMs
        For step_ As Integer = 1 To total
            If token.IsCancellationRequested Then Exit For
            Dim sliceMs As Integer = Math.Min(stepMs, rest)
            rest -= sliceMs
            Await Task.Delay(sliceMs)
            Call ProgressHub.PROGRESS_UPDATEEX(step_, total, pgsTXT, 5, False, "MAP", False, 100)
        Next

        Call ProgressHub.PROGRESS_END(pgsTXT, False, "MAP", False)
        If flgWait = True Then Call WalkWait(False)

    End Function

    ''' <summary>
    ''' Returns True when the view already has a CoreWebView2, or when initialising it with the
    ''' shared environment succeeds.
    ''' </summary>
    Private Async Function EnsureWebViewReadyAsync(wv As WebView2) As Task(Of Boolean)
        If wv Is Nothing OrElse wv.IsDisposed Then Return False

        Try
            If wv.CoreWebView2 IsNot Nothing Then Return True

            ' ★ env を作る（2回目以降はキャッシュが返る）
            Dim env As CoreWebView2Environment = Await GetSharedWebViewEnvironmentAsync()

            ' ★ まだ用意できてなければ入れる（初回）
            If _wvEnv Is Nothing Then _wvEnv = env

            ' ★ ユーザーデータフォルダは “環境作成時に固定” なので、ここでは渡さない
            Await wv.EnsureCoreWebView2Async(_wvEnv)

            Return True

        Catch ex As Exception
            ' Forgetting the failed creation task lets the next call build a new environment
            ' instead of awaiting the failed one again.
            _wvEnvTask = Nothing
            CM.ErrMsg("Failed to initialize WebView2." & vbCrLf & ex.Message, "")
            Return False
        End Try
    End Function

End Class
