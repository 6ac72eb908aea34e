Imports System.Runtime.InteropServices
Imports System.Drawing
Imports System.Windows.Forms


Module ListViewUtils
    Private Const PAD_COL_NAME As String = "LVW_PAD_SCROLLBAR"
    Private Const PAD_COL_TAG As String = "PAD"
    ' Adjust ListView height to show exactly 'rowCount' visible rows.
    ' - Uses real row height by measuring an item (not font heuristics)
    ' - Accounts for header height if visible
    ' - Optionally adds horizontal scrollbar height if present
    Public Sub AdjustListViewHeightByRows(lv As ListView, rowCount As Integer)
        If lv Is Nothing OrElse rowCount < 0 Then Exit Sub

        ' Only meaningful in Details view
        If lv.View <> View.Details Then Exit Sub

        ' Ensure handle is created so item/header bounds are valid
        If Not lv.IsHandleCreated Then lv.CreateControl()

        ' Measure row height from actual items (most accurate).
        ' If list is empty, temporarily add one item, measure, then clear it.
        Dim wasEmpty As Boolean = False
        ' A temporary row is needed because GetItemRect needs an existing item. It is cleared
        ' again before the list is resized.
        If lv.Items.Count = 0 Then
            lv.Items.Add("[temp]")
            wasEmpty = True
        End If

        ' Row height in pixels (from the first item). Fallback if zero.
        Dim rowBounds As Rectangle = Rectangle.Empty
        Dim rowH As Integer = 0
        If lv.Items.Count > 0 Then
            rowBounds = lv.GetItemRect(0, ItemBoundsPortion.Entire)
            rowH = Math.Max(1, rowBounds.Height)
        Else
            ' fallback if something goes wrong
            rowH = Math.Max(1, lv.Font.Height + 6)
        End If

        If wasEmpty Then lv.Items.Clear()

        ' Measure header height if the header is visible
        Dim headerH As Integer = 0
        If lv.HeaderStyle <> ColumnHeaderStyle.None Then
            ' Use Win32 message to get the header window rect
            Dim hHdr As IntPtr = SendMessage(lv.Handle, LVM_GETHEADER, IntPtr.Zero, IntPtr.Zero)
            If hHdr <> IntPtr.Zero Then
                Dim r As RECT
                ' GetWindowRect gives screen coordinates, and only the difference between Bottom
                ' and Top is used.
                If GetWindowRect(hHdr, r) Then
                    headerH = Math.Max(0, r.Bottom - r.Top)
                End If
            End If
            ' If no header height was obtained, it is estimated from the font.
            If headerH <= 0 Then
                ' Fallback if we couldn't query the header: rough estimate
                headerH = lv.Font.Height + 8
            End If
        End If

        ' Determine if a horizontal scrollbar is visible (optional tweak)
        Dim hScrollVisible As Boolean = False   ' default off
        Dim hScrollH As Integer = If(hScrollVisible, SystemInformation.HorizontalScrollBarHeight, 0)

        ' Final client height: header + rows + optional hscroll
        Dim targetClientH As Integer = headerH + (rowH * rowCount) + hScrollH

        ' Set the control so its client area shows exactly the requested rows.
        ' Setting ClientSize avoids having to compensate for borders/padding.
        lv.ClientSize = New Size(lv.ClientSize.Width, targetClientH)
    End Sub


    ' Does this ListView currently have a vertical scrollbar (i.e., more items
    ' than can fit in the visible client area)?
    Public Function HasVScroll(lv As ListView) As Boolean
        If lv Is Nothing Then Return False
        ' Without a handle the message cannot be sent, so no scrollbar is reported.
        If Not lv.IsHandleCreated Then Return False
        If lv.View <> View.Details Then Return False
        If lv.Items.Count = 0 Then Return False

        ' How many items fit entirely in the client area (per-page)?
        Dim perPage As Integer = CInt(SendMessage(lv.Handle, LVM_GETCOUNTPERPAGE, IntPtr.Zero, IntPtr.Zero))
        If perPage <= 0 Then Return False

        ' If total items exceed a full page, the vertical scrollbar is (or will be) visible
        Return lv.Items.Count > perPage
    End Function

    ' Sizes the LAST column so the horizontal span reaches exactly the client's right edge.
    ' Compensates for the vertical scrollbar only when it's actually needed.
    Public Sub FitBodyToClientWidth(body As ListView, Optional lastMinWidth As Integer = 40)
        If body Is Nothing OrElse body.View <> View.Details OrElse body.Columns.Count = 0 Then Exit Sub

        ' Leave room for the vertical scrollbar only if the body scrolls
        Dim vbar As Integer = If(HasVScroll(body), SystemInformation.VerticalScrollBarWidth, 0)

        ' Client area currently available to the body (excluding its own borders)
        Dim avail As Integer = Math.Max(0, body.ClientSize.Width - vbar)

        Dim lastIdx As Integer = body.Columns.Count - 1

        ' Sum widths of all but the last column
        Dim sumOthers As Integer = 0
        For i As Integer = 0 To lastIdx - 1
            sumOthers += body.Columns(i).Width
        Next

        ' Remaining width becomes the last column's width
        Dim remainder As Integer = avail - sumOthers
        ' For example, a 500 px client, a 17 px scrollbar and 300 px of other columns give a last
        ' column of 183. If remainder falls below lastMinWidth, the minimum wins and the columns
        ' extend past the client edge.
        Dim newLast As Integer = Math.Max(lastMinWidth, remainder)

        body.BeginUpdate()
        Try
            body.Columns(lastIdx).Width = newLast
        Finally
            body.EndUpdate()
        End Try
    End Sub

    Public Sub SetupRightAlignedFirstDataColumn(lvw As ListView)
        lvw.View = View.Details
        lvw.FullRowSelect = True
        lvw.AllowColumnReorder = False

        ' Hidden spacer column (idx 0) so the first visible column lands at idx 1
        Dim spacer As New ColumnHeader()
        spacer.Text = ""         ' blank header
        spacer.Width = 1       ' invisible divider; won't mess up left widths
        lvw.Columns.Insert(0, spacer)

        ' The visible 2nd column (idx 1): "No" header, right aligned items
        Dim colNo As New ColumnHeader()
        colNo.Text = "No"
        colNo.TextAlign = HorizontalAlignment.Right
        colNo.Width = 60
        ' Add appends, so "No" lands at index 1 only when the list had no columns before this
        ' call.
        lvw.Columns.Add(colNo)
    End Sub
    Public Sub RemoveSelectedItems(lvw As ListView)
        If lvw Is Nothing OrElse lvw.SelectedItems.Count = 0 Then Exit Sub

        ' Snapshot first so the for-each isn't disturbed by removals
        Dim items As New List(Of ListViewItem)()
        For Each li As ListViewItem In lvw.SelectedItems
            items.Add(li)
        Next

        For Each li As ListViewItem In items
            lvw.Items.Remove(li)
        Next
    End Sub
    ' Paint rows (by index) with 'color'.
    ' If clearOthers = True, other rows are reset to the control's default colors.
    Public Sub ColorRows(lv As ListView,
                         rowIndices As IEnumerable(Of Integer),
                         color As Color,
                         Optional clearOthers As Boolean = True,
                         Optional preserveSelection As Boolean = True)
        If lv Is Nothing OrElse lv.Items Is Nothing OrElse lv.Items.Count = 0 Then Exit Sub

        ' For coloring--snapshot current selection if asked
        Dim selIdxs As New List(Of Integer)()
        ' Setting item colours can disturb the visible selection, so the selected indices are
        ' captured beforehand.
        If preserveSelection Then
            For i As Integer = 0 To lv.Items.Count - 1
                If lv.Items(i).Selected Then selIdxs.Add(i)
            Next
        End If

        lv.BeginUpdate()
        Try
            ' Reset everything to the control's default colors
            If clearOthers Then
                Dim defBack As Color = If(lv.BackColor.IsEmpty, SystemColors.Window, lv.BackColor)
                Dim defFore As Color = If(lv.ForeColor.IsEmpty, SystemColors.WindowText, lv.ForeColor)
                For i As Integer = 0 To lv.Items.Count - 1
                    lv.Items(i).BackColor = defBack
                    lv.Items(i).ForeColor = defFore
                Next
            End If

            ' Paint only the rows we care about
            For Each i In rowIndices
                If i >= 0 AndAlso i < lv.Items.Count Then
                    lv.Items(i).BackColor = color
                End If
            Next

            ' Re-apply selection (avoids repaint gymnastics)
            If preserveSelection Then
                For Each i As Integer In selIdxs
                    If i >= 0 AndAlso i < lv.Items.Count Then
                        lv.Items(i).Selected = True
                    End If
                Next
            End If

        Finally
            lv.EndUpdate()
        End Try
    End Sub
    ' Clears all custom back/fore colors on every row back to the control's defaults.
    Public Sub ClearRowColors(lv As ListView)
        If lv Is Nothing OrElse lv.Items.Count = 0 Then Exit Sub

        ' Default colors (what BackColor=Empty / ForeColor=Empty would render anyway)
        Dim defBack As Color = If(lv.BackColor.IsEmpty, SystemColors.Window, lv.BackColor)
        Dim defFore As Color = If(lv.ForeColor.IsEmpty, SystemColors.WindowText, lv.ForeColor)

        lv.BeginUpdate()
        Try
            For i As Integer = 0 To lv.Items.Count - 1
                Dim li = lv.Items(i)
                li.BackColor = defBack
                li.ForeColor = defFore
            Next
        Finally
            lv.EndUpdate()
        End Try
    End Sub
    ' Row color
    Public Structure T_ROW_COLOR
        Public Back As Color
        Public Fore As Color
    End Structure

    ''' <summary>
    ''' Colours are stored by row position, not by item.
    ''' </summary>
    Public Function SnapshotRowColors(lv As ListView) As List(Of T_ROW_COLOR)
        Dim snap As New List(Of T_ROW_COLOR)()
        If lv Is Nothing OrElse lv.Items.Count = 0 Then Return snap
        For i As Integer = 0 To lv.Items.Count - 1
            Dim it = lv.Items(i)
            Dim s As New T_ROW_COLOR With {
            .Back = it.BackColor,
            .Fore = it.ForeColor
        }
            snap.Add(s)
        Next
        Return snap
    End Function

    Public Sub RestoreRowColors(lv As ListView, snap As IList(Of T_ROW_COLOR))
        If lv Is Nothing OrElse snap Is Nothing OrElse lv.Items.Count = 0 OrElse snap.Count = 0 Then Exit Sub
        lv.BeginUpdate()
        Try
            ' Restores by position up to the shorter length. Rows beyond the snapshot keep their
            ' current colours. If rows were reordered, the colours follow positions rather than
            ' items.
            For i As Integer = 0 To Math.Min(lv.Items.Count, snap.Count) - 1
                lv.Items(i).BackColor = snap(i).Back
                lv.Items(i).ForeColor = snap(i).Fore
            Next
        Finally
            lv.EndUpdate()
        End Try
    End Sub
    Private Class __DnDState
        Public DragSource As ListView = Nothing     ' the list we're dragging FROM
        Public DragIndices As List(Of Integer) = New List(Of Integer)() ' saved source indices
        Public EnableReorder As Boolean = True
        ''' <summary>
        ''' MinValue never equals a real Y, so the first DragOver always draws the line.
        ''' </summary>
        Public LastInsertionY As Integer = Integer.MinValue
        ''' <summary>
        ''' -1 means no insertion line is currently drawn.
        ''' </summary>
        Public LastInsertionIndex As Integer = -1
        Public AfterReorder As Action(Of ListView) = Nothing
    End Class

    ' Maps each ListView to its DnD state
    Private ReadOnly __dndMap As New Dictionary(Of ListView, __DnDState)()

    Private Const __DND_FMT As String = "LVW/ROW-INDEXES"

    ' Attach/detach
    Public Sub AttachDnD(lv As ListView,
                         Optional enableReorder As Boolean = True,
                         Optional afterReorder As Action(Of ListView) = Nothing)
        If lv Is Nothing Then Exit Sub
        Dim st As New __DnDState() With {.EnableReorder = enableReorder, .AfterReorder = afterReorder}
        ' Attaching again replaces the state for this list.
        __dndMap(lv) = st

        lv.AllowDrop = True
        AddHandler lv.ItemDrag, AddressOf __OnItemDrag
        AddHandler lv.DragEnter, AddressOf __OnDragEnter
        AddHandler lv.DragOver, AddressOf __OnDragOver
        AddHandler lv.DragLeave, AddressOf __OnDragLeave
        AddHandler lv.DragDrop, AddressOf __OnDragDrop

        ' Sensible defaults for this feature
        lv.FullRowSelect = True
        lv.HideSelection = False
    End Sub

    Public Sub DetachDnD(lv As ListView)
        If lv Is Nothing Then Exit Sub
        Try
            RemoveHandler lv.ItemDrag, AddressOf __OnItemDrag
            RemoveHandler lv.DragEnter, AddressOf __OnDragEnter
            RemoveHandler lv.DragOver, AddressOf __OnDragOver
            RemoveHandler lv.DragLeave, AddressOf __OnDragLeave
            RemoveHandler lv.DragDrop, AddressOf __OnDragDrop
        Finally
            __HideInsertionLine(lv)
            If __dndMap.ContainsKey(lv) Then __dndMap.Remove(lv)
        End Try
    End Sub

    ' Basic drag start – selection -> DoDragDrop
    Private Sub __OnItemDrag(sender As Object, e As ItemDragEventArgs)
        Dim lv = TryCast(sender, ListView)
        If lv Is Nothing OrElse Not __dndMap.ContainsKey(lv) Then Exit Sub
        Dim st = __dndMap(lv)

        st.DragSource = lv
        st.DragIndices.Clear()

        ' multi-select drag
        If lv.SelectedIndices Is Nothing OrElse lv.SelectedIndices.Count = 0 Then
            st.DragSource = Nothing
            Exit Sub
        End If
        For Each i As Integer In lv.SelectedIndices
            st.DragIndices.Add(i)
        Next
        ' Sorted so the block is reinserted in its original top-to-bottom order.
        st.DragIndices.Sort()

        ' Drag the set of selected row indexes inside this ListView.
        Dim dobj As New DataObject()
        dobj.SetData(__DND_FMT, st.DragIndices.ToArray())
        ' DoDragDrop returns only after the drag ends. The payload is the sorted index array.
        lv.DoDragDrop(dobj, DragDropEffects.Move)
        st.DragSource = Nothing
    End Sub

    Private Sub __OnDragEnter(sender As Object, e As DragEventArgs)
        Dim lv = TryCast(sender, ListView)
        If lv Is Nothing OrElse Not __dndMap.ContainsKey(lv) Then Exit Sub
        Dim st = __dndMap(lv)

        If e.Data Is Nothing Then
            e.Effect = DragDropEffects.None
            Return
        End If

        ' Only data in this module's row-index format is accepted, and only while reordering is
        ' enabled.
        If e.Data.GetDataPresent(__DND_FMT) AndAlso st.EnableReorder Then
            e.Effect = DragDropEffects.Move
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub

    ' draw insertion cue + auto-scroll when hovering near edges
    Private Sub __OnDragOver(sender As Object, e As DragEventArgs)
        Dim lv = TryCast(sender, ListView)
        If lv Is Nothing OrElse Not __dndMap.ContainsKey(lv) Then Exit Sub
        Dim st = __dndMap(lv)

        ' default
        If e.Data Is Nothing OrElse Not e.Data.GetDataPresent(__DND_FMT) Then
            e.Effect = DragDropEffects.None
            __HideInsertionLine(lv)
            Return
        End If

        If Not st.EnableReorder Then
            e.Effect = DragDropEffects.None
            __HideInsertionLine(lv)
            Return
        End If

        e.Effect = DragDropEffects.Move

        Dim clientPt = lv.PointToClient(New Drawing.Point(e.X, e.Y))
        Dim insertIndex = __ResolveInsertionIndex(lv, clientPt)

        ' maintain insertion line
        If clientPt.Y <> st.LastInsertionY OrElse insertIndex <> st.LastInsertionIndex Then
            __HideInsertionLine(lv)
            __ShowInsertionLine(lv, insertIndex)
            st.LastInsertionY = clientPt.Y
            ' The stored index must change only after hiding, because hiding redraws at the old
            ' index.
            st.LastInsertionIndex = insertIndex
        End If

        ' drag auto scroll
        Const EDGE As Integer = 18
        ' Scrolls when the cursor is within EDGE (18 px) of the top or bottom of the client area.
        If clientPt.Y < EDGE Then
            __EnsureVisibleSafe(lv, Math.Max(0, insertIndex - 1))
        ElseIf clientPt.Y > lv.ClientSize.Height - EDGE Then
            __EnsureVisibleSafe(lv, Math.Min(lv.Items.Count - 1, insertIndex))
        End If
    End Sub

    Private Sub __OnDragLeave(sender As Object, e As System.EventArgs)
        Dim lv = TryCast(sender, ListView)
        If lv Is Nothing Then Exit Sub
        __HideInsertionLine(lv)
        If __dndMap.ContainsKey(lv) Then
            Dim st = __dndMap(lv)
            st.LastInsertionY = Integer.MinValue
            st.LastInsertionIndex = -1
        End If
    End Sub

    Private Sub __OnDragDrop(sender As Object, e As DragEventArgs)
        Dim lv = TryCast(sender, ListView)
        If lv Is Nothing Then Exit Sub
        __HideInsertionLine(lv)

        If Not __dndMap.ContainsKey(lv) Then Exit Sub
        Dim st = __dndMap(lv)

        ' Reset only after the line has been hidden. Hiding redraws at LastInsertionIndex, so
        ' clearing it first would leave the XOR line on screen.
        st.LastInsertionY = Integer.MinValue
        st.LastInsertionIndex = -1

        ' The drop is ignored unless the payload carries this module's row-index format, the drag
        ' started in this list, and reordering is enabled.
        If e.Data Is Nothing OrElse Not e.Data.GetDataPresent(__DND_FMT) OrElse Not st.EnableReorder Then Exit Sub
        If st.DragSource IsNot lv Then Exit Sub

        ' retrieve index array and validate
        Dim srcArr = DirectCast(e.Data.GetData(__DND_FMT), Integer())
        If srcArr Is Nothing OrElse srcArr.Length = 0 Then Exit Sub

        Dim clientPt As Point = lv.PointToClient(New Drawing.Point(e.X, e.Y))
        Dim insertIndex As Integer = __ResolveInsertionIndex(lv, clientPt)

        ' do the reorder
        __ReorderBlock(lv, srcArr.ToList(), insertIndex)

        ' let the owner react (e.g., renumber, SnapshotOriginal, UpdateChangeListeners)
        If st.AfterReorder IsNot Nothing Then st.AfterReorder(lv)
    End Sub

    ''' <summary>
    ''' Any drop from minIdx to maxIdx + 1 counts as dropping just after the last dragged row. For
    ''' example, with {2,3} dropped at 3, the target becomes 4. After the two removals above it, the
    ''' insert lands at 2 and the order is unchanged.
    ''' </summary>
    Private Sub __ReorderBlock(lv As ListView, srcIdxs As List(Of Integer), insertIndex As Integer)
        If lv Is Nothing OrElse srcIdxs Is Nothing OrElse srcIdxs.Count = 0 Then Exit Sub
        srcIdxs.Sort()

        ' Normalize insertion point if we drop inside or adjacent to the dragged block
        Dim minIdx As Integer = srcIdxs.First()
        Dim maxIdx As Integer = srcIdxs.Last()
        If insertIndex >= minIdx AndAlso insertIndex <= maxIdx + 1 Then
            insertIndex = maxIdx + 1
        End If

        ' Snapshot cloned items in original order
        Dim cloned As New List(Of ListViewItem)()
        For Each i As Integer In srcIdxs
            ' Clones are taken before any removal, while srcIdxs still point at the original rows.
            cloned.Add(CType(lv.Items(i).Clone(), ListViewItem))
        Next

        lv.BeginUpdate()
        Try
            ' Remove from highest to lowest to keep indexes valid
            For i As Integer = srcIdxs.Count - 1 To 0 Step -1
                ' Removing the highest index first keeps the lower indices in srcIdxs valid.
                lv.Items.RemoveAt(srcIdxs(i))
            Next

            ' --- Adjust only for removals ABOVE the target index ---
            Dim removedAbove As Integer = srcIdxs.Where(Function(x) x < insertIndex).Count()
            insertIndex -= removedAbove
            If insertIndex < 0 Then insertIndex = 0
            If insertIndex > lv.Items.Count Then insertIndex = lv.Items.Count

            ' Insert clones in original order
            Dim firstIdx As Integer = insertIndex
            For Each li As ListViewItem In cloned
                lv.Items.Insert(insertIndex, li)
                insertIndex += 1
            Next

            ' Reselect moved rows
            For Each li As ListViewItem In lv.Items
                li.Selected = False
            Next
            ' The moved rows occupy firstIdx through firstIdx + cloned.Count - 1 after insertion.
            For i As Integer = firstIdx To firstIdx + cloned.Count - 1
                lv.Items(i).Selected = True
            Next

            ' Ensure visible (e.g., move first item to top)
            If lv.Items.Count > 0 Then
                lv.EnsureVisible(Math.Min(lv.Items.Count - 1, firstIdx))
                lv.Focus()
            End If
        Finally
            lv.EndUpdate()
        End Try
    End Sub
    ' Draw/hide a horizontal insertion line at the row gap corresponding to insertIndex.
    Private Sub __ShowInsertionLine(lv As ListView, insertIndex As Integer)
        If lv Is Nothing Then Exit Sub

        ' Convert "gap index" to a y coordinate (client space)
        If insertIndex >= 0 AndAlso insertIndex < lv.Items.Count Then
            ' A gap before an existing row is drawn at that row's top edge. A gap at the end is
            ' drawn at the last row's bottom edge.
            Dim rb = lv.Items(insertIndex).GetBounds(ItemBoundsPortion.Entire)
            __DrawHLine(lv, rb.Top)
        ElseIf lv.Items.Count > 0 Then
            Dim rb = lv.Items(lv.Items.Count - 1).GetBounds(ItemBoundsPortion.Entire)
            __DrawHLine(lv, rb.Bottom)
        Else
            __DrawHLine(lv, 0)
        End If
    End Sub

    Private Sub __HideInsertionLine(lv As ListView)
        ' Erase by XOR-ing again at same y if we can find it
        If lv Is Nothing OrElse Not __dndMap.ContainsKey(lv) Then Exit Sub
        Dim st = __dndMap(lv)
        ' A second XOR draw at the same gap restores the pixels underneath. An index of -1 means
        ' no line is currently drawn.
        If st.LastInsertionIndex >= 0 Then __ShowInsertionLine(lv, st.LastInsertionIndex)
    End Sub

    ' XOR-draws a horizontal insertion line at the given client Y.
    Private Sub __DrawHLine(lv As Control, y As Integer)
        Dim hdc As IntPtr = GetDC(lv.Handle)
        Try
            ' DrawReversibleLine takes screen coordinates, so both ends are converted from client
            ' space.
            Dim p1 = lv.PointToScreen(New Drawing.Point(0, y))
            Dim p2 = lv.PointToScreen(New Drawing.Point(lv.ClientSize.Width - 1, y))
            ControlPaint.DrawReversibleLine(p1, p2, SystemColors.Highlight)
        Finally
            ReleaseDC(lv.Handle, hdc)
        End Try
    End Sub

    Private Function __ResolveInsertionIndex(lv As ListView, clientPt As Point) As Integer
        If lv.Items.Count = 0 Then Return 0

        ' If hovering over an item, decide "before" vs "after" by comparing with vertical mid-line.
        Dim hit = lv.GetItemAt(clientPt.X, clientPt.Y)
        If hit IsNot Nothing Then
            Dim rb = hit.GetBounds(ItemBoundsPortion.Entire)
            ' The split is at the item's midpoint. For example, with Top 40 and Height 17 the
            ' mid-line is 48: Y 47 returns the item's index and Y 48 returns index + 1.
            If clientPt.Y < (rb.Top + rb.Height \ 2) Then
                ' before this item
                Return hit.Index
            Else
                ' after this item
                Return hit.Index + 1
            End If
        Else
            ' Below the last item or to the left/right outside: if above the first row -> 0; else -> end
            If clientPt.Y < (lv.ClientSize.Height \ 2) Then
                Return 0
            Else
                Return lv.Items.Count
            End If
        End If
    End Function

    Private Sub __EnsureVisibleSafe(lv As ListView, idx As Integer)
        If idx < 0 OrElse idx >= lv.Items.Count Then Exit Sub
        lv.EnsureVisible(idx)
    End Sub

    ' Return which column index is at client X for lv.
    Public Function GetColumnIndexAtX(lv As ListView, x As Integer) As Integer
        Dim runningX As Integer = 0
        ' Columns are walked in index order with x measured from the left edge of column 0. For
        ' example, with widths 60 and 100: x 59 gives 0, x 60 gives 1, and x 160 gives -1.
        For idx As Integer = 0 To lv.Columns.Count - 1
            Dim nextEdge As Integer = runningX + lv.Columns(idx).Width
            If x >= runningX AndAlso x < nextEdge Then Return idx
            runningX = nextEdge
        Next
        Return -1 ' beyond last column
    End Function

    ' Sync every item's SubItem(columnIndex) with a default value
    ' Rule:
    '   • If 0 items selected  → use 1st item as default
    '   • If 1 (or more) selected → use 1st selected item as default
    '   • Apply default to ALL rows (or to the selected rows if 2+ selected)
    Public Sub SyncListViewColumn(lvw As ListView, columnIndex As Integer)
        If lvw Is Nothing OrElse lvw.Items.Count = 0 Then Exit Sub
        If columnIndex < 0 OrElse columnIndex >= lvw.Columns.Count Then Exit Sub

        ' Decide the source "default" item and which rows we sync
        Dim selCount As Integer = 0
        If lvw.SelectedItems IsNot Nothing Then selCount = lvw.SelectedItems.Count

        Dim source As ListViewItem
        Dim targetRows As IEnumerable(Of ListViewItem)

        If selCount = 0 Then
            ' Nothing selected: take 1st item ⇒ apply to ALL rows
            source = lvw.Items(0)
            targetRows = lvw.Items.Cast(Of ListViewItem)()
        ElseIf selCount = 1 Then
            ' 1 selected: treat it as default ⇒ apply to ALL rows
            source = lvw.SelectedItems(0)
            targetRows = lvw.Items.Cast(Of ListViewItem)()
        Else
            ' 2+ selected: 1st selected is default ⇒ apply to ALL SELECTED rows
            source = lvw.SelectedItems(0)
            targetRows = lvw.SelectedItems.Cast(Of ListViewItem)()
        End If

        ' Guard: source must have the requested subitem
        If source.SubItems.Count <= columnIndex Then Exit Sub
        Dim defaultVal As String = source.SubItems(columnIndex).Text

        Dim totalRows As Integer = targetRows.Count
        Dim rowsDone As Integer = 0
        Dim BAR As String = "Syncing column values"
        ProgressHub.PROGRESS_BEGIN(BAR, False, "MAP", False)

        lvw.BeginUpdate()
        For Each targetRow As ListViewItem In targetRows
            rowsDone += 1

            ' Skip the source row itself to avoid redundant writes
            If targetRow Is source Then
            Else
                If targetRow.SubItems.Count > columnIndex Then
                    ' Only differing cells are written. Rows too short for the column are skipped.
                    If targetRow.SubItems(columnIndex).Text <> defaultVal Then
                        targetRow.SubItems(columnIndex).Text = defaultVal
                    End If
                End If
            End If

            ProgressHub.PROGRESS_UPDATEEX(rowsDone, totalRows, BAR, 5, False, "MAP", False, 100)
        Next
        lvw.EndUpdate()
        ProgressHub.PROGRESS_END(BAR, False, "MAP", False)
    End Sub
    ' Inverts selection state for every item: selected ↔ unselected
    ''' <summary>
    ''' Copies the selected rows, every subitem joined by sep, one line per row; withHeader puts
    ''' the column headers first. Nothing is copied when no row is selected.
    ''' </summary>
    Public Sub CopySelectedRowsToClipboard(lvw As ListView, withHeader As Boolean, sep As String)
        If lvw Is Nothing OrElse lvw.SelectedItems.Count = 0 Then Return
        Dim lines As New List(Of String)
        If withHeader Then
            lines.Add(String.Join(sep, lvw.Columns.Cast(Of ColumnHeader)().Select(Function(c) c.Text)))
        End If
        For Each it As ListViewItem In lvw.SelectedItems
            lines.Add(String.Join(sep, it.SubItems.Cast(Of ListViewItem.ListViewSubItem)().Select(Function(s) s.Text)))
        Next
        Clipboard.SetText(String.Join(Environment.NewLine, lines))
    End Sub

    Public Sub InvertSelectedItems(lvw As ListView)
        If lvw Is Nothing OrElse lvw.Items.Count = 0 Then Exit Sub

        ' Capture states first (avoid mid-iteration weirdness)
        Dim newState(lvw.Items.Count - 1) As Boolean
        For i As Integer = 0 To lvw.Items.Count - 1
            newState(i) = Not lvw.Items(i).Selected
        Next

        lvw.BeginUpdate()
        For i As Integer = 0 To lvw.Items.Count - 1
            lvw.Items(i).Selected = newState(i)
        Next
        lvw.EndUpdate()
    End Sub

    ' Win32 interop needed to determine if the ListView shows a vscroll
    <DllImport("user32.dll", CharSet:=CharSet.Auto)>
    Private Function SendMessage(hWnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
    End Function

    <DllImport("user32.dll")>
    Private Function ReleaseDC(hWnd As IntPtr, hDC As IntPtr) As Integer
    End Function

#Region "WIN32_API"

    <StructLayout(LayoutKind.Sequential)>
    Private Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

    <DllImport("user32.dll", SetLastError:=True)>
    Private Function GetWindowRect(hWnd As IntPtr, ByRef lpRect As RECT) As Boolean
    End Function

    <DllImport("user32.dll")>
    Private Function GetDC(hWnd As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' Header and count-per-page are ListView messages offset from LVM_FIRST (&amp;H1000).
    ''' </summary>
    Private Const LVM_GETHEADER As Integer = LVM_FIRST + 31    ' ListView header
    Private Const LVM_FIRST As Integer = &H1000              ' Common base : 4096
    Private Const LVM_GETCOUNTPERPAGE As Integer = LVM_FIRST + 40
#End Region


End Module
