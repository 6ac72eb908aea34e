''' <summary>
''' Fast list view helpers for large GPX lists.
''' </summary>
Public Module ListViewBoost

    ''' <summary>
    ''' Number of rows that fit fully in the visible area below the header.
    ''' </summary>
    Public Function GetCountPerPage(lv As ListView) As Integer
        If lv Is Nothing Then Return 0
        Dim itemH As Integer = If(lv.Items.Count > 0, lv.GetItemRect(0).Height, lv.Font.Height + 4)
        Dim top As Integer = If(lv.TopItem IsNot Nothing, Math.Max(0, lv.TopItem.Bounds.Top), 0)
        Return Math.Max(0, (lv.ClientSize.Height - top) \ Math.Max(1, itemH))
    End Function

    ''' <summary>
    ''' Brings row index into view without jumping when it is already visible. A row above or below
    ''' the page is shown with stepRows rows of context beyond it, so stepping through the list
    ''' scrolls in blocks. flgSelect True also selects and focuses the row.
    ''' </summary>
    Public Sub MoveSelectSmart(lv As ListView, index As Integer, flgSelect As Boolean, stepRows As Integer)
        If lv Is Nothing OrElse index < 0 OrElse index >= lv.Items.Count Then Exit Sub
        If flgSelect Then
            lv.SelectedItems.Clear()
            lv.Items(index).Selected = True
            lv.Items(index).Focused = True
        End If
        Dim perPage As Integer = GetCountPerPage(lv)
        Dim top As Integer = If(lv.TopItem IsNot Nothing, lv.TopItem.Index, 0)
        If perPage > 0 Then
            If index < top Then
                lv.EnsureVisible(Math.Max(0, index - stepRows))
            ElseIf index > top + perPage - 1 Then
                lv.EnsureVisible(Math.Min(lv.Items.Count - 1, index + stepRows))
            End If
        End If
        lv.EnsureVisible(index)
    End Sub

    ''' <summary>
    ''' Runs body between BeginUpdate and EndUpdate; EndUpdate runs even if body throws.
    ''' </summary>
    Public Sub WithRedrawSuspended(lv As ListView, body As Action)
        lv.BeginUpdate()
        Try
            body()
        Finally
            lv.EndUpdate()
        End Try
    End Sub

End Module
