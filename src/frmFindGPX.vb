' Runs a find window over a ListView. The user picks a search kind, a matching search panel is
' built, and Find moves the list's selection to the next matching row. Each kind maps to a
' UserControl that implements ISearchUnit, and that control's ValidateInputs and FindNext do the
' matching. This form only tracks where the next search starts and which rows to color. The shared
' flag wrapNextFromTop makes the next search begin at row 0 after a kind change, a parameter
' change, or a search that ran past the end.
Partial Public Class frmFindGPX
    ' フィールド
    Public MainForm As frmMain
    ''' <summary>
    ''' When set, FormClosing lets the form really close instead of hiding it.
    ''' </summary>
    Public isAppExit As Boolean = False
    Public Property TargetListView As ListView     ' 検索対象のListView参照
    Public FINF_HIT_COLOR As Color       ' 一致項目の表示色
    Public highlightEnabled As Boolean = False ' トラック一致時にハイライト（CheckBox から同期）
    ' ハイライト表示制御
    Private highlightApplied As Boolean = False ' ハイライト実行の有無

    ' ハイライト管理用メンバー
    Private hitIndices As New List(Of Integer)()
    ''' <summary>
    ''' Reset to -1 whenever EnsureHighlightUpToDate replaces or clears hitIndices.
    ''' </summary>
    Private hitCursor As Integer = -1
    Private hasHighlight As Boolean = False

    ' 選択制御
    Private currentCtrl As UserControl
    ''' <summary>
    ''' The same object as currentCtrl, seen as ISearchUnit. It is Nothing when no panel is shown or
    ''' the control lacks the interface, and then every search path returns early.
    ''' </summary>
    Private currentUnit As ISearchUnit
    Private wrapNextFromTop As Boolean = False ' 今のパラメータで「先頭から」を一度だけ許可

    ' 表示色設定
    Private FindColor As Color

    ' 定数
    Private Structure SearchEntry
        Public DisplayName As String
        Public ControlType As Type
    End Structure
    ''' <summary>
    ''' The array order is the cmbKind item order, so a combo index is also an index here. Several
    ''' kinds share one control type, and the created control isn't told which kind was picked.
    ''' </summary>
    Private Shared ReadOnly ENTRIES As SearchEntry() = {
        New SearchEntry() With {.DisplayName = "No", .ControlType = GetType(UcFindNo)},
        New SearchEntry() With {.DisplayName = "Time", .ControlType = GetType(UcFindNo)},
        New SearchEntry() With {.DisplayName = "Position", .ControlType = GetType(UcFindNo)},
        New SearchEntry() With {.DisplayName = "Elevation", .ControlType = GetType(UcFindNo)},
        New SearchEntry() With {.DisplayName = "Speed", .ControlType = GetType(UcFindNo)},
        New SearchEntry() With {.DisplayName = "Distance", .ControlType = GetType(UcFindNo)},
        New SearchEntry() With {.DisplayName = "Gap", .ControlType = GetType(UcFindDistance)},
        New SearchEntry() With {.DisplayName = "Slope", .ControlType = GetType(UcFindDistance)},
        New SearchEntry() With {.DisplayName = "Heading", .ControlType = GetType(UcFindDistance)},
        New SearchEntry() With {.DisplayName = "Label & Description", .ControlType = GetType(UcFindLabeDescription)},
        New SearchEntry() With {.DisplayName = "DateTime Change", .ControlType = GetType(UcFindDatetimeChange)}}

    ' 共通初期化
    ' 既存のコンストラクター定義
    Public Sub New(main As frmMain, lvw As ListView)
        InitializeComponent()
        Me.AutoScaleMode = AutoScaleMode.Dpi
        Me.MainForm = main
        Me.TargetListView = lvw
    End Sub

    ' ロード(.ini)
    Public Function LoadParam(ByVal iniFName As String, ByVal sname As String) As UInteger
        ' rrc is never changed, so the result is always 0.
        Dim rrc As Integer = 0
        Dim iniF As New iniFile(iniFName)

        ' 表示色
        FindColor = CM.GetColorFromIni(iniF, sname, "color", Globals.DEFAULT_FIND_COLOR)
        ' ハイライト表示を有効にするか
        highlightEnabled = iniF.ReadValueBool(sname, "highlight", False)

        Return CUInt(rrc)
    End Function

    ' フォームクロース
    Private Sub frmFindGPX_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' Clears the main form's reference so it no longer points at a closed form.
        MainForm.findgpxForm = Nothing
        CM.DebOut("[FRM][CLO][END][FND]", CM.LVL_DEBUG)
        Return
    End Sub

    ' フォームクロージング
    Private Sub frmFindGPX_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Dim reason As CloseReason = e.CloseReason

        CM.DebOut("[FRM][CLO][ING][FND]", CM.LVL_DEBUG)
        ' 仮のハイライトを消す
        SearchParamChanged()
        ' Application-level or owner-driven closes really close. A user close is cancelled and the
        ' form is only hidden, so its panel and settings survive. Selection and row colors in the
        ' list were already cleared above for every reason, including a hide.
        If isAppExit OrElse
       reason = CloseReason.ApplicationExitCall OrElse
       reason = CloseReason.FormOwnerClosing OrElse
       reason = CloseReason.MdiFormClosing OrElse
       reason = CloseReason.TaskManagerClosing OrElse
       reason = CloseReason.WindowsShutDown Then
            CM.DebOut("[FRM][CLO][FND]", CM.LVL_DEBUG)
            e.Cancel = False
            Return
        End If
        If reason = CloseReason.UserClosing Then
            CM.DebOut("[FRM][CLO][FND][×]", CM.LVL_DEBUG)
            e.Cancel = True
            Me.Hide()
            Return
        End If
        CM.DebOut("[FRM][CLO][FND]", CM.LVL_DEBUG)
        e.Cancel = False
        Return
    End Sub

    Private Sub frmFindGPX_Load(sender As Object, e As EventArgs) Handles Me.Load
        InitForm()
        highlightApplied = False
    End Sub

    ' コンボボックスKind変更
    Private Sub cmbKind_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbKind.SelectedIndexChanged
        KindChange()
    End Sub

    ' 検索
    Private Sub btnFind_Click(sender As Object, e As EventArgs) Handles btnFind.Click
        ' Validation runs here only when a search could happen. The highlight pass and FindNext
        ' validate again on their own, so invalid input shows its message once and stops before
        ' both.
        If TargetListView IsNot Nothing AndAlso TargetListView.Items.Count > 0 AndAlso currentUnit IsNot Nothing AndAlso
           Not ValidateSearchInputs() Then Return
        If highlightEnabled Then
            ' Rescans the whole list and recolors every match on each click, before stepping to
            ' the next one.
            EnsureHighlightUpToDate()
        End If
        GoFind()
    End Sub

    ' キャンセル
    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    ' ------- プライベート関数 ------- 
    ' フォームの初期化
    Private Sub InitForm()
        ' cmbKindのリストアップ
        cmbKind.Items.Clear()
        For i As Integer = 0 To ENTRIES.Length - 1
            cmbKind.Items.Add(ENTRIES(i).DisplayName)
        Next
        If cmbKind.Items.Count > 0 Then
            cmbKind.SelectedIndex = 0
        End If
        ' Setting SelectedIndex to 0 may already have run KindChange through the event. ShowIndex
        ' disposes any existing panel first, so this call just rebuilds it. With an empty combo,
        ' -1 leaves no panel.
        ShowIndex(cmbKind.SelectedIndex)

        ' SearchParamChanged below sets the flag back to True, so the first search starts at row
        ' 0.
        wrapNextFromTop = False
        SearchParamChanged()
    End Sub

    ' Kind選択変更時
    Private Sub KindChange()
        ShowIndex(cmbKind.SelectedIndex)
        wrapNextFromTop = True
        SearchParamChanged()
    End Sub

    ' 検索を実行(GoFind)
    Private Sub GoFind()
        Dim selIndex As Integer = FindNext()

        CM.DebOut($"[FND][IDX:{selIndex}]", CM.LVL_DEBUG)

        If selIndex >= 0 Then
            ' 見つかった → 選択＆可視化
            SelectRow(TargetListView, selIndex)
        Else
            CM.InfoMsg("Reached the end. No more matches.", "")
            ' Every -1, including one from FindNext's early returns, makes the next click restart
            ' at row 0.
            wrapNextFromTop = True
        End If
    End Sub

    ' 指定インデックスのSubPanelを表示
    Private Sub ShowIndex(ByVal idx As Integer)
        pnlFindParam.SuspendLayout() ' ちらつき防止

        If currentCtrl IsNot Nothing Then
            pnlFindParam.Controls.Remove(currentCtrl)
            ' The old panel is disposed, so values typed into it are lost when the kind changes.
            currentCtrl.Dispose()
            currentCtrl = Nothing
            currentUnit = Nothing
        End If

        If idx >= 0 AndAlso idx < ENTRIES.Length Then
            Dim t As Type = ENTRIES(idx).ControlType
            ' The control type needs a parameterless constructor, and it must be a UserControl or
            ' this cast throws.
            currentCtrl = CType(Activator.CreateInstance(t), UserControl)
            currentCtrl.Dock = DockStyle.Fill ' いつも親パネル一杯に
            pnlFindParam.Controls.Add(currentCtrl)
            currentUnit = TryCast(currentCtrl, ISearchUnit)
        End If

        pnlFindParam.ResumeLayout()
    End Sub

    ' Shows the unit's message (or "Invalid parameters.") and returns False when the search
    ' parameters are invalid.
    Private Function ValidateSearchInputs() As Boolean
        Dim msg As String = ""
        ' The unit may fill msg with its own reason. An empty reason falls back to the generic
        ' text.
        If currentUnit.ValidateInputs(msg) Then Return True
        If String.IsNullOrEmpty(msg) Then msg = "Invalid parameters."
        CM.InfoMsg(msg, "")
        Return False
    End Function

    ' 検索実行
    Private Function FindNext() As Integer
        ' 未選択/未入力なら何もしない
        If TargetListView Is Nothing OrElse TargetListView.Items.Count = 0 Then Return -1
        If currentUnit Is Nothing Then Return -1

        If Not ValidateSearchInputs() Then Return -1

        ' 検索要求
        Dim fromIdx As Integer
        ' Example with 10 rows: if row 3 is selected, the search starts at 4. With nothing
        ' selected, selIdx stays -1, so it starts at 0. With row 9 selected, fromIdx is 10, so no
        ' search runs and the next click wraps to the top.
        If wrapNextFromTop Then
            fromIdx = 0
            wrapNextFromTop = False
        Else
            Dim selIdx As Integer = -1
            If TargetListView.SelectedIndices IsNot Nothing AndAlso TargetListView.SelectedIndices.Count > 0 Then
                selIdx = TargetListView.SelectedIndices(0)
            End If
            fromIdx = selIdx + 1
        End If

        If fromIdx >= TargetListView.Items.Count Then
            ' selIdx+1がリスト末尾を超える位置なら検索せずに即FALSEを返す
            ' 次回NextFind実行時にfromIdx=0で先頭から検索
            wrapNextFromTop = True
            Return -1
        End If

        Dim foundIdx As Integer
        ' A negative result means no match from fromIdx onward, and it arms the wrap for the next
        ' click.
        foundIdx = currentUnit.FindNext(TargetListView, fromIdx, True)

        ' 結果
        If foundIdx >= 0 Then
            Return foundIdx
        Else
            wrapNextFromTop = True
            Return -1
        End If
    End Function

    ' 選択と可視化
    Private Sub SelectRow(lv As ListView, index As Integer)
        If index >= 0 AndAlso index < lv.Items.Count Then
            ' Clearing first leaves exactly one selected, focused row, scrolled into view. Focus
            ' then moves from this form to the list.
            lv.SelectedItems.Clear()
            lv.Items(index).Selected = True
            lv.Items(index).Focused = True
            lv.EnsureVisible(index)
            lv.Focus()
        End If
    End Sub

    ' 全一致をハイライト
    Private Function ApplyHighlightOnce() As Boolean
        If TargetListView Is Nothing OrElse TargetListView.Items.Count = 0 Then Return False
        If currentUnit Is Nothing Then Return False

        If Not ValidateSearchInputs() Then Return False

        Dim hits As New List(Of Integer)()
        Dim fromIdx As Integer = 0

        ' Restarts the scan just past each hit, so the loop only advances if every returned index
        ' is at least fromIdx.
        Do
            Dim idx As Integer = currentUnit.FindNext(TargetListView, fromIdx, True)
            If idx < 0 Then Exit Do
            hits.Add(idx)
            fromIdx = idx + 1
        Loop

        If hits.Count = 0 Then
            CM.InfoMsg("No matches for current parameters.", "")
            Return False
        End If

        ' 検索パラメータ変更
        SearchParamChanged()

        ' ハイライト表示
        ListViewUtils.ColorRows(TargetListView, hits, FindColor, False, True)
        Return True
    End Function

    ' 検索パラメータ変更
    Public Sub SearchParamChanged()
        ' Used on load, kind change, closing and before highlighting. It drops every row color and
        ' the selection, not just the ones this form set.
        If TargetListView IsNot Nothing Then
            ' 選択解除
            TargetListView.SelectedItems.Clear()
            ' ハイライト解除
            ListViewUtils.ClearRowColors(TargetListView)
        End If
        ' 状態を戻す
        highlightApplied = False
        wrapNextFromTop = True
    End Sub

    ' ハイライト処理 (必要なタイミングで呼ぶ)
    Private Function EnsureHighlightUpToDate() As Boolean
        If TargetListView Is Nothing OrElse TargetListView.Items.Count = 0 Then Return False
        If currentUnit Is Nothing Then Return False

        If Not ValidateSearchInputs() Then Return False

        ' BEGIN, every update and END must use this same key so they refer to one progress
        ' display.
        Const DLG_KEY As String = "Processing search results" ' 任意の一意キー
        ProgressHub.PROGRESS_BEGIN(DLG_KEY, False, "MAIN", False)

        Dim hits As New List(Of Integer)()
        Dim fromIdx As Integer = 0
        Dim totalCount As Integer = TargetListView.Items.Count
        Do
            Dim idx As Integer = currentUnit.FindNext(TargetListView, fromIdx, False)
            If idx < 0 Then Exit Do
            hits.Add(idx)
            fromIdx = idx + 1
            ' Reports the next start row against the row count. For example, a hit at row 49 of
            ' 200 reports 50 of 200.
            ProgressHub.PROGRESS_UPDATEEX(fromIdx, totalCount, DLG_KEY, 5, False, "MAIN", False, 60)
        Loop

        Dim hasHits As Boolean = False
        ' Clearing and recoloring happen between BeginUpdate and EndUpdate so the list repaints
        ' once.
        TargetListView.BeginUpdate()

        ' まずハイライトを完全消去
        ListViewUtils.ClearRowColors(TargetListView)

        ProgressHub.PROGRESS_UPDATE(80, DLG_KEY, False, "MAIN", False)
        If hits.Count > 0 Then
            ' 見つかったあとに色を付ける
            ListViewUtils.ColorRows(TargetListView, hits, FindColor, False, True)
            ProgressHub.PROGRESS_UPDATE(90, DLG_KEY, False, "MAIN", False)
            ' The new list replaces hitIndices rather than being copied into it.
            hitIndices = hits
            hitCursor = -1
            hasHighlight = True
            hasHits = True
        Else
            hitIndices.Clear()
            hitCursor = -1
            hasHighlight = False

            CM.InfoMsg("No matches for current parameters.", "")
        End If

        TargetListView.EndUpdate()
        ProgressHub.PROGRESS_END(DLG_KEY, False, "MAIN", False)
        ' The Find click ignores this result and steps to the next match either way.
        Return hasHits
    End Function

End Class
