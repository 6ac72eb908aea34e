' Reorders the overlays of a GMapControl to follow a list of overlay ids, and can move a single
' overlay to the end of the collection. ParseOverlayIdOrder turns delimited text into the id list
' that SortOverlaysById takes. In that list, a token's index is its priority, and a token ending
' in * matches ids by prefix. Overlays that match nothing go to the end or the front, and ties
' keep their current order. Both public subs re-post themselves onto the UI thread when called
' from another thread.
Imports System.Collections.Generic
Imports GMap.NET.WindowsForms

''' <summary>
''' GMap の Overlay 表示順（Z-order）を Id ベースで制御するモジュール。
''' - 現在の Overlays を Priority(0始まり, 小さいほど先頭側) / OldIndex(元順) で安定ソート
''' - Overlay.Id が IdOrder に無い場合は末尾(既定)へ送る
''' </summary>
Public Module GMapOverlaySortModule

    Private Structure T_SORT_ITEM
        Public Overlay As GMapOverlay
        Public Priority As Integer   ' 小さいほど先頭側
        Public OldIndex As Integer   ' 元の順番（同点安定用）
    End Structure

    ''' <summary>
    ''' 現在の Overlays を Id の優先度に従って並び替えます。
    ''' </summary>
    Public Sub SortOverlaysById(
        ByVal gmc As GMapControl,
        ByVal idOrder As IList(Of String),
        Optional ByVal unknownToEnd As Boolean = True,
        Optional ByVal marshalToUiThread As Boolean = True,
        Optional ByVal doRefresh As Boolean = True
    )
        If gmc Is Nothing OrElse idOrder Is Nothing Then Return

        ' UI スレッド以外から呼ばれた場合は UI スレッドに委譲
        If marshalToUiThread AndAlso gmc.InvokeRequired Then
            ' BeginInvoke is asynchronous, so this call returns before any sorting happens. The
            ' re-posted call passes False so it cannot post itself again.
            gmc.BeginInvoke(New Action(
                Sub() SortOverlaysById(gmc, idOrder, unknownToEnd, False, doRefresh)
            ))
            Return
        End If

        ' --- Id → Priority の辞書を作る（先頭が優先）---
        Dim pr As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

        ' ワイルドカード（末尾 * の前方一致）は別に保持
        Dim wildcards As New List(Of KeyValuePair(Of String, Integer)) ' (prefix, priority)

        ' Priority is the raw index, counting skipped blank tokens, so gaps can occur: {"A", "",
        ' "B*"} gives A priority 0 and prefix B priority 2.
        For i As Integer = 0 To idOrder.Count - 1
            Dim token As String = idOrder(i)
            If String.IsNullOrEmpty(token) Then Continue For
            token = token.Trim()
            If token = "" Then Continue For

            If token.EndsWith("*", StringComparison.Ordinal) Then
                Dim prefix As String = token.Substring(0, token.Length - 1)
                If prefix <> "" Then
                    ' Exact ids are looked up before any wildcard, whatever their positions. With
                    ' {"Road*", "Roads"}, the id "Roads" gets 1, not 0.
                    wildcards.Add(New KeyValuePair(Of String, Integer)(prefix, i))
                End If
            Else
                ' A repeated id keeps the index of its first occurrence.
                If Not pr.ContainsKey(token) Then
                    pr.Add(token, i)
                End If
            End If
        Next

        ' --- まず現在の並び（Overlays の enumerate 順）をスナップショット ---
        Dim cur As New List(Of GMapOverlay)()
        ' Copied first because the collection is cleared and rebuilt from this copy below.
        For Each ov As GMapOverlay In gmc.Overlays
            cur.Add(ov)
        Next

        ' --- 優先度と元順を付与 ---
        Dim items As New List(Of T_SORT_ITEM)()
        For i As Integer = 0 To cur.Count - 1
            Dim ov As GMapOverlay = cur(i)
            Dim id As String = ""
            ' A Nothing entry gets an empty id and the unknown priority. It is then skipped when
            ' the collection is re-added.
            If ov IsNot Nothing Then id = ov.Id

            Dim p As Integer

            If String.IsNullOrEmpty(id) Then
                ' Priorities are only compared, never added, so these extremes cannot overflow.
                ' They place unmatched overlays after, or before, every listed one.
                p = If(unknownToEnd, Integer.MaxValue, Integer.MinValue)
            Else
                If pr.ContainsKey(id) Then
                    p = pr(id)
                Else
                    ' ワイルドカード一致をチェック
                    Dim matched As Boolean = False
                    For Each kv As KeyValuePair(Of String, Integer) In wildcards
                        ' Wildcards are tried in list order, and the first matching prefix wins,
                        ' case-insensitively.
                        If id.StartsWith(kv.Key, StringComparison.OrdinalIgnoreCase) Then
                            p = kv.Value
                            matched = True
                            Exit For
                        End If
                    Next
                    If Not matched Then
                        p = If(unknownToEnd, Integer.MaxValue, Integer.MinValue)
                    End If
                End If
            End If

            Dim it As New T_SORT_ITEM()
            it.Overlay = ov
            it.Priority = p
            it.OldIndex = i
            items.Add(it)
        Next

        ' --- Id 優先度 → 同優先度では元の順番で安定ソート ---
        items.Sort(
            Function(a As T_SORT_ITEM, b As T_SORT_ITEM) As Integer
                ' List.Sort is not stable, so OldIndex breaks ties. Unmatched overlays therefore
                ' keep their relative order.
                Dim c As Integer = a.Priority.CompareTo(b.Priority)
                If c <> 0 Then Return c
                Return a.OldIndex.CompareTo(b.OldIndex)
            End Function
        )

        ' --- 並び替え適用 ---
        gmc.Overlays.Clear()
        For Each it As T_SORT_ITEM In items
            If it.Overlay IsNot Nothing Then
                gmc.Overlays.Add(it.Overlay)
            End If
        Next

        If doRefresh Then gmc.Refresh()
    End Sub

    ''' <summary>
    ''' 指定 Id の Overlay を最前面（= 配列終端側）へ移動します。
    ''' </summary>
    Public Sub BringOverlayToFrontById(
        ByVal gmc As GMapControl,
        ByVal overlayId As String,
        Optional ByVal marshalToUiThread As Boolean = True,
        Optional ByVal doRefresh As Boolean = True
    )
        If gmc Is Nothing OrElse String.IsNullOrEmpty(overlayId) Then Return

        If marshalToUiThread AndAlso gmc.InvokeRequired Then
            gmc.BeginInvoke(New Action(
                Sub() BringOverlayToFrontById(gmc, overlayId, False, doRefresh)
            ))
            Return
        End If

        Dim target As GMapOverlay = Nothing
        For Each ov As GMapOverlay In gmc.Overlays
            ' Only the first overlay with a case-insensitively equal id is moved.
            If ov IsNot Nothing AndAlso String.Equals(ov.Id, overlayId, StringComparison.OrdinalIgnoreCase) Then
                target = ov
                Exit For
            End If
        Next

        If target IsNot Nothing Then
            ' Removing and then adding puts the overlay at the end of the collection. Nothing
            ' changes and no refresh happens when no id matches.
            gmc.Overlays.Remove(target)
            gmc.Overlays.Add(target)
            If doRefresh Then gmc.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Splits text into trimmed id tokens for SortOverlaysById. Empty or Nothing text returns an
    ''' empty list, never Nothing.
    ''' </summary>
    Public Function ParseOverlayIdOrder(
        ByVal text As String,
        Optional ByVal delimiter As Char = "|"c,
        Optional ByVal unique As Boolean = True,
        Optional ByVal ignoreBrToken As Boolean = True
    ) As List(Of String)

        Dim result As New List(Of String)()
        If String.IsNullOrEmpty(text) Then Return result

        Dim seen As HashSet(Of String) = Nothing
        If unique Then
            seen = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        End If

        ' StringSplitOptions.None keeps empty pieces, and the trim check below drops them, so
        ' "A||B" yields A and B.
        Dim parts() As String = text.Split(New Char() {delimiter}, StringSplitOptions.None)
        For i As Integer = 0 To parts.Length - 1

            Dim token As String = parts(i)
            If token Is Nothing Then Continue For

            token = token.Trim()
            If token = "" Then Continue For

            ' <BR> はユーザーの見た目用トークンなので無視（残したいならフラグで調整）
            If ignoreBrToken AndAlso String.Equals(token, "<BR>", StringComparison.OrdinalIgnoreCase) Then
                Continue For
            End If

            If unique Then
                ' Duplicates are compared ignoring case and the first spelling is kept, so "A|a"
                ' yields only A.
                If seen.Contains(token) Then
                    Continue For
                End If
                seen.Add(token)
            End If

            result.Add(token)
        Next

        Return result
    End Function

End Module
