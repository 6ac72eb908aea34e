' Keeps, per row uid, a set of check marks keyed by source kind, each with a priority and a
' display text, in one module-level two-level dictionary shared by all callers. Callers change
' marks with SetChkMark, RemoveChkMark, the Clear methods or SyncInterpolationMark. They then call
' one of the Render methods, which rebuild the text through BuildChkText and write it into the
' row's check sub-item. Changes are not pushed to the ListView, so a render call must follow any
' update that should become visible.
Option Explicit On
Option Strict On

Imports System.Text

''' <summary>
''' ==== CHKマーク管理モジュール ====
''' すべてのCHKマーク種別を統合管理する単一の管理モジュール
''' 
''' - チェックマークの優先度管理（全データ共通）
''' - ListView表示メンテナンス（SubItems(0)の更新）
''' 
''' 設計方針：
'''   CHK マーク種別について定数を定義する
'''   CHK マーク種別ごとに優先度を定義する
'''   CHK マーク設定時に CHK マーク種別と同時に優先度を設定できる
'''   CHK マークが設定されたデータに対して ListView 表示メンテナンスが可能な構成にする
''' </summary>
Public Module ChkMarkManagerModule

    ''' <summary>
    ''' One mark on one uid; SourceKey is stored trimmed, so it matches the inner dictionary key and
    ''' serves as the sort tie-breaker in CompareChkMark.
    ''' </summary>
    Private Structure T_CHK_MARK
        Public SourceKey As String
        Public Priority As Integer
        Public Text As String
    End Structure

    ''' <summary>
    ''' Outer key is the uid and inner key the source kind, both compared case-insensitively; an
    ''' inner dictionary is dropped once its last mark goes, so any uid present here has at least
    ''' one mark. The uid is used as given, without trimming, so " A1" and "A1" are separate
    ''' entries.
    ''' </summary>
    Private ReadOnly ChkMarkMap As New Dictionary(Of String, Dictionary(Of String, T_CHK_MARK))(StringComparer.OrdinalIgnoreCase)

    '------------------------------------------------------------
    ' CHK マーク定義
    ' CHK マーク追加が必要な場合は以下に定義する
    '------------------------------------------------------------

    ' --- 写真マーク ---
    Public Const CHKMARK_SOURCE_PHOTO As String = "PHOTO"
    ' --- 補間マーク ---
    Public Const CHKMARK_SOURCE_INTERP As String = "INTERP"

    ''' <summary>
    ''' Lower numbers sort first in BuildChkText, so an interpolation mark is shown to the left of a
    ''' photo mark.
    ''' </summary>
    Public Const CHKMARK_PRIORITY_INTERP As Integer = 10
    Public Const CHKMARK_PRIORITY_PHOTO As Integer = 100

    Public Const CHKMARK_ICON_INTERP As String = "+"

    ''' <summary>
    ''' CHK マークを設定する
    ''' </summary>
    Public Sub SetChkMark(uid As String, sourceKey As String, priority As Integer, text As String)
        ' Only the source key is trimmed; a null key becomes empty and is rejected below.
        Dim key As String = If(sourceKey, "").Trim()

        If String.IsNullOrWhiteSpace(uid) Then Exit Sub
        If key = "" Then Exit Sub
        ' Empty text means "no mark", so it removes any existing mark of this kind instead of
        ' storing an entry that would display nothing.
        If String.IsNullOrEmpty(text) Then
            RemoveChkMark(uid, key)
            Exit Sub
        End If

        Dim byUid As Dictionary(Of String, T_CHK_MARK) = Nothing
        If Not ChkMarkMap.TryGetValue(uid, byUid) Then
            byUid = New Dictionary(Of String, T_CHK_MARK)(StringComparer.OrdinalIgnoreCase)
            ChkMarkMap(uid) = byUid
        End If

        Dim itm As New T_CHK_MARK
        itm.SourceKey = key
        itm.Priority = priority
        itm.Text = text
        ' Assignment replaces an earlier mark of the same kind, so each uid holds at most one mark
        ' per source key.
        byUid(key) = itm
    End Sub

    ''' <summary>
    ''' CHK マークを削除する
    ''' </summary>
    Public Sub RemoveChkMark(uid As String, sourceKey As String)
        Dim key As String = If(sourceKey, "").Trim()

        If String.IsNullOrWhiteSpace(uid) Then Exit Sub
        If key = "" Then Exit Sub

        Dim byUid As Dictionary(Of String, T_CHK_MARK) = Nothing
        If Not ChkMarkMap.TryGetValue(uid, byUid) Then Exit Sub

        If byUid.ContainsKey(key) Then byUid.Remove(key)
        ' Dropping the emptied inner dictionary keeps the rule that a uid present in the map has
        ' marks.
        If byUid.Count = 0 Then
            ChkMarkMap.Remove(uid)
        End If
    End Sub

    ''' <summary>
    ''' 指定した CHK マーク種別に一致する CHK マークをすべて削除する
    ''' </summary>
    Public Sub ClearChkMarksBySource(sourceKey As String)
        Dim key As String = If(sourceKey, "").Trim()
        Dim targets As List(Of String)
        Dim i As Integer

        If key = "" Then Exit Sub

        ' Keys are copied first because removing entries from a Dictionary while enumerating its
        ' Keys throws InvalidOperationException.
        targets = New List(Of String)(ChkMarkMap.Keys)
        For i = 0 To targets.Count - 1
            Dim byUid As Dictionary(Of String, T_CHK_MARK) = Nothing
            If ChkMarkMap.TryGetValue(targets(i), byUid) Then
                If byUid.ContainsKey(key) Then byUid.Remove(key)
                If byUid.Count = 0 Then
                    ChkMarkMap.Remove(targets(i))
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' CHK マークをすべて削除する
    ''' </summary>
    Public Sub ClearAllChkMarks()
        ChkMarkMap.Clear()
    End Sub

    ''' <summary>
    ''' True when uid carries a mark from sourceKey (keys compared as SetChkMark stores them).
    ''' </summary>
    Public Function HasChkMark(uid As String, sourceKey As String) As Boolean
        Dim byUid As Dictionary(Of String, T_CHK_MARK) = Nothing
        If String.IsNullOrWhiteSpace(uid) Then Return False
        If Not ChkMarkMap.TryGetValue(uid, byUid) Then Return False
        ' A null or blank source key becomes empty, which is never stored, so it yields False.
        Return byUid.ContainsKey(If(sourceKey, "").Trim())
    End Function

    '------------------------------------------------------------
    ' CHK マーク表示文字列を生成する（唯一の表示ソース生成ロジック）
    '------------------------------------------------------------
    Public Function BuildChkText(uid As String) As String
        Dim byUid As Dictionary(Of String, T_CHK_MARK)
        Dim items As List(Of T_CHK_MARK)
        Dim sb As StringBuilder
        Dim i As Integer

        If String.IsNullOrWhiteSpace(uid) Then
            BuildChkText = ""
            Exit Function
        End If

        byUid = Nothing
        If Not ChkMarkMap.TryGetValue(uid, byUid) Then
            BuildChkText = ""
            Exit Function
        End If

        If byUid.Count = 0 Then
            BuildChkText = ""
            Exit Function
        End If

        ' Marks are sorted by CompareChkMark and concatenated; e.g. PHOTO "P" (100) and INTERP "+"
        ' (10) give "+P", and equal priorities fall back to case-insensitive source key order.
        items = New List(Of T_CHK_MARK)(byUid.Values)
        items.Sort(AddressOf CompareChkMark)

        sb = New StringBuilder()
        For i = 0 To items.Count - 1
            If Not String.IsNullOrEmpty(items(i).Text) Then
                sb.Append(items(i).Text)
            End If
        Next

        BuildChkText = sb.ToString()
    End Function

    '------------------------------------------------------------
    ' CHK マーク表示を元に ListView 表示メンテナンスを実行する
    '------------------------------------------------------------
    Public Sub RenderChkMarksByUid(lvw As ListView, uid As String)
        Dim itm As ListViewItem
        Dim txt As String

        If lvw Is Nothing Then Exit Sub
        If String.IsNullOrWhiteSpace(uid) Then Exit Sub
        ' The uid is looked up as the ListViewItem key, so rows are matched by their Name.
        If Not lvw.Items.ContainsKey(uid) Then Exit Sub

        itm = lvw.Items(uid)
        If itm Is Nothing Then Exit Sub
        If itm.SubItems.Count <= 0 Then Exit Sub

        txt = BuildChkText(uid)
        ' The cell is written only when its text differs; a uid with no marks gets an empty
        ' string, which clears an old mark.
        If itm.SubItems(LVW_CHK).Text <> txt Then
            itm.SubItems(LVW_CHK).Text = txt
        End If
    End Sub

    '------------------------------------------------------------
    ' 複数 uid に対する ListView 表示メンテナンス
    '------------------------------------------------------------
    Public Sub RenderChkMarksByUids(lvw As ListView, uids As IEnumerable(Of String))
        Dim uid As String

        If lvw Is Nothing Then Exit Sub
        If uids Is Nothing Then Exit Sub

        For Each uid In uids
            RenderChkMarksByUid(lvw, uid)
        Next
    End Sub

    '------------------------------------------------------------
    ' ListView 全件に対して ListView 表示メンテナンスを実行する
    '------------------------------------------------------------
    Public Sub RebuildChkMarksAll(lvw As ListView)
        If lvw Is Nothing Then Exit Sub

        ' Each row is rendered through its Name, so rows with a blank Name are skipped by the
        ' whitespace check in RenderChkMarksByUid.
        For Each itm As ListViewItem In lvw.Items
            If itm IsNot Nothing Then
                RenderChkMarksByUid(lvw, itm.Name)
            End If
        Next
    End Sub

    '------------------------------------------------------------
    ' CHK マークの表示優先順位を比較する
    ' 優先度が同一の場合は CHK マーク種別文字列で比較する
    '------------------------------------------------------------
    Private Function CompareChkMark(a As T_CHK_MARK, b As T_CHK_MARK) As Integer
        Dim c As Integer
        ' Ascending priority: the smaller value is displayed further left.
        c = a.Priority.CompareTo(b.Priority)
        If c <> 0 Then
            CompareChkMark = c
            Exit Function
        End If
        CompareChkMark = StringComparer.OrdinalIgnoreCase.Compare(a.SourceKey, b.SourceKey)
    End Function

    '------------------------------------------------------------
    ' 補間マーク更新の統合入口
    ' 呼び出し側は補間状態や uidの取得には関与せず、
    ' 「どの uidにどの状態を適用するか」だけを渡す
    '------------------------------------------------------------
    Public Sub SyncInterpolationMark(uid As String, isInterpolated As Boolean)
        If String.IsNullOrWhiteSpace(uid) Then Exit Sub

        ' The interpolation mark's priority and icon are fixed here, so callers only pass the uid
        ' and the state.
        If isInterpolated Then
            SetChkMark(uid, CHKMARK_SOURCE_INTERP, CHKMARK_PRIORITY_INTERP, CHKMARK_ICON_INTERP)
        Else
            RemoveChkMark(uid, CHKMARK_SOURCE_INTERP)
        End If

    End Sub

End Module
