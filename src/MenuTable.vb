' Gates menu items by a numeric license level, using a table of rows that are matched to
' ToolStripItems by Name. MenuMode walks the table and, for each row, finds the same-named items
' in a MenuStrip and in the context menus reachable from root. It sets Visible from the row's use
' flag, can also set Enabled from the level, and writes the row text once per table and name. Two
' module-level dictionaries keyed by the table list instance hold state shared between calls: a
' name-to-row lookup built by EnsureCache, and the set of names whose text is already written.
' Click handlers pass their sender to GetMenuCtrl, AllowMenu or GetMenuIdx, which resolve the row
' through that same lookup.
Imports System.Windows.Forms

Friend Module MenuTable
    ' 0: for ALL
    Public Const MENU_LVL_NG As Integer = 0
    ''' <summary>
    ''' MENU_LVL_NG and MENU_LVL_ALL share the value 0, so a row at either level passes the lvl
    ''' &gt;= row.lvl check for any level of zero or more, and LevelToName shows it as "NG".
    ''' </summary>
    Public Const MENU_LVL_ALL As Integer = 0

    ''' <summary>
    ''' Levels are compared only as integers, so their order matters: level 3 passes every row whose
    ''' lvl is 0 to 3.
    ''' </summary>
    Public Const MENU_LVL_TRIAL As Integer = 1      ' TRIALVERSION
    Public Const MENU_LVL_NORMAL As Integer = 2     ' NORMALVERSION
    Public Const MENU_LVL_PRO As Integer = 3        ' PROFESSIONAL
    Public Const MENU_LVL_PROEX As Integer = 4      ' PROFESSIONALEX

    Public Const CTRL_LICENSE_ENABLE_YES As Boolean = True
    Public Const CTRL_LICENSE_ENABLE_NO As Boolean = False

    ''' <summary>
    ''' Named Boolean values for the use and tag arguments of T_MENU_CTRL, so table literals read as
    ''' flags instead of bare True/False.
    ''' </summary>
    Public Const ADD_TAG_YES As Boolean = True
    Public Const ADD_TAG_NO As Boolean = False
    Public Const USE_YES As Boolean = True
    Public Const USE_NO As Boolean = False
    Public Const TAG_YES As Boolean = True
    Public Const TAG_NO As Boolean = False

    '=========================================================
    ' T_MENU_CTRL (Menu control table row)
    '=========================================================
    Public Class T_MENU_CTRL
        ''' <summary>
        ''' idx is only handed back by GetMenuIdx; rows are always looked up by name, never by idx.
        ''' </summary>
        Public idx As Integer
        Public use As Boolean
        ''' <summary>
        ''' Must equal the target ToolStripItem.Name under ordinal (case-sensitive) comparison and
        ''' be unique within one table, or EnsureCache throws.
        ''' </summary>
        Public name As String
        Public text As String
        ''' <summary>
        ''' Minimum level; the row is allowed when the caller's level is equal or higher.
        ''' </summary>
        Public lvl As Integer
        ''' <summary>
        ''' When True and MenuMode's showNeedTag is set, an under-licensed row gets its required
        ''' level name appended to its text.
        ''' </summary>
        Public tag As Boolean

        Public Sub New(idx As Integer, use As Boolean, name As String, text As String, lvl As Integer, tag As Boolean)
            Me.idx = idx
            Me.use = use
            Me.name = name
            Me.text = text
            Me.lvl = lvl
            Me.tag = tag
        End Sub
    End Class

    '-----------------------------------------------------------------
    ' Menu control mode (Menu alias check + enable/disable application)
    '   lvl          : License level (MENU_LVL_NORMAL / MENU_LVL_PRO / ..)
    '   menu         : Target MenuStrip
    '   root         : Start point to collect ContextMenuStrip (Form/Control recommended)
    '   table        : Menu control table
    '   enableControl: If True, also applies Enable/Disable (Visible is always applied)
    '   showNeedTag  : If True, append " [PRO]" style alias when required level is higher than current license
    '-----------------------------------------------------------------
    Public Sub MenuMode(lvl As Integer,
                        menu As MenuStrip,
                        root As Object,
                        table As List(Of MenuTable.T_MENU_CTRL),
                        enableControl As Boolean,
                        showNeedTag As Boolean)

        ' --- Basic validation ---
        If menu Is Nothing Then Throw New ArgumentNullException(NameOf(menu))
        ' All three arguments are checked before the empty-table exit, so a null argument throws
        ' even when there is nothing to apply.
        If root Is Nothing Then Throw New ArgumentNullException(NameOf(root))
        If table Is Nothing Then Throw New ArgumentNullException(NameOf(table))
        If table.Count = 0 Then Exit Sub ' no targets

        ' ContextMenuStrip derives from Control, so this accepts every Control including a strip.
        If (TypeOf root IsNot Control) AndAlso (TypeOf root IsNot ContextMenuStrip) Then
            Throw New ArgumentException("root type must be Control or ContextMenuStrip", NameOf(root))
        End If

        ' --- Ensure gate cache exists for this table ---
        EnsureCache(table)

        ' --- Track controls that already received text application (duplication guard) ---
        Dim appliedSet As HashSet(Of String) = Nothing
        ' TextAppliedByTable remembers, per table list instance, which row names already had their
        ' text written, so later calls with the same list only refresh Visible and Enabled.
        If Not TextAppliedByTable.TryGetValue(table, appliedSet) Then
            appliedSet = New HashSet(Of String)(StringComparer.Ordinal)
            TextAppliedByTable.Add(table, appliedSet)
        End If

        ' --- Collect target contexts ---
        Dim ctxList As List(Of ContextMenuStrip) = New List(Of System.Windows.Forms.ContextMenuStrip)()
        ' ContextMenuStrip is tested first because it is also a Control; in the other branch only
        ' strips assigned to ContextMenuStrip properties in the tree are gathered.
        If TypeOf root Is ContextMenuStrip Then
            ctxList.Add(CType(root, ContextMenuStrip))
        Else
            ctxList = CollectContextMenus(CType(root, Control))
        End If
        ' rootName is used only in exception messages.
        Dim rootName As String = ""
        If TypeOf root Is Control Then
            rootName = CType(root, Control).Name
        ElseIf TypeOf root Is ContextMenuStrip Then
            rootName = CType(root, ContextMenuStrip).Name
        End If

        ' --- Apply for each table row ---
        For idx As Integer = 0 To table.Count - 1
            ' A Nothing or unnamed row aborts the pass with an exception; rows before it have
            ' already been applied.
            Dim row As MenuTable.T_MENU_CTRL = table(idx)
            If row Is Nothing Then
                Throw New InvalidOperationException(
                    "Menu table row is Nothing [index=" & idx.ToString() & "] [tableCount=" & table.Count.ToString() & "] [menu=" & menu.Name & "] [root=" & rootName & "]")
            End If
            If String.IsNullOrEmpty(row.name) Then
                Throw New InvalidOperationException(
                    "Menu table row name is empty [index=" & idx.ToString() & "] [text=" & row.text & "] [tableCount=" & table.Count.ToString() & "] [menu=" & menu.Name & "] [root=" & rootName & "]")
            End If

            Dim useFlag As Boolean = row.use
            ' Example: lvl 2 (NORMAL) with row.lvl 3 gives lvlOkLocal False, so enabledWanted is
            ' False even when use is True.
            Dim lvlOkLocal As Boolean = (lvl >= row.lvl)
            Dim enabledWanted As Boolean = (useFlag AndAlso lvlOkLocal)

            ' 1) Find target item on MenuStrip
            Dim menuItem As ToolStripItem = FindItemByName(menu.Items, row.name)
            ' FindItemByName also searches drop-down children, so the name may belong to a submenu
            ' entry at any depth.
            Dim hitMenu As Boolean = (menuItem IsNot Nothing)

            ' 2) Decide whether "text application" is bypassed (only first hit until success)
            Dim doTextApply As Boolean = Not appliedSet.Contains(row.name)

            ' 3) Build target Text if applicable
            Dim targetText As String = Nothing
            ' Text is built with the level of the first call only; a later call with another level
            ' leaves the earlier label and tag in place.
            If doTextApply Then
                targetText = row.text
                If Not String.IsNullOrEmpty(targetText) Then
                    ' Example: showNeedTag and row.tag True, lvl 2, row.lvl 3, text "Export" gives
                    ' "Export  [PRO]" with two spaces; an empty row.text is never written, so the
                    ' item's own text stays.
                    If (showNeedTag AndAlso row.tag AndAlso (lvl < row.lvl)) Then
                        targetText = targetText & "  [" & LevelToName(row.lvl) & "]"
                    End If
                End If
            End If

            ' 4) Apply
            '   - Null TargetText means it is not a text-application timing
            '   - However, for non-text application targets, Visible/Enabled should be applied each time
            Dim hitAnyCtx As Boolean = False
            ' ctxHitCount and ctxNames only feed the not-found message.
            Dim ctxHitCount As Integer = 0
            Dim ctxNames As String = ""
            
            ' hitAnyCtx also counts a MenuStrip hit, so a row needs a match in the MenuStrip or in
            ' at least one context menu.
            If hitMenu Then
                hitAnyCtx = True
                ' Visible follows only the use flag, never the level, so an under-licensed item
                ' stays visible and is merely disabled when enableControl is set; DisplayStyle
                ' Text hides any item image.
                menuItem.Visible = useFlag
                menuItem.DisplayStyle = ToolStripItemDisplayStyle.Text
                menuItem.ImageScaling = ToolStripItemImageScaling.None
                If enableControl Then menuItem.Enabled = enabledWanted
                If doTextApply AndAlso (Not String.IsNullOrEmpty(targetText)) Then
                    menuItem.Text = targetText
                End If
            End If

            ' Every context menu is checked, not only the first hit, so a name shared by several
            ' strips is updated in all of them.
            For ctxIndex As Integer = 0 To ctxList.Count - 1
                Dim ctx As ContextMenuStrip = ctxList(ctxIndex)
                If ctxIndex > 0 Then
                    ctxNames = ctxNames & ","
                End If
                ctxNames = ctxNames & ctx.Name
                Dim cmsItem As ToolStripItem = FindItemByName(ctx.Items, row.name)
                If cmsItem IsNot Nothing Then
                    hitAnyCtx = True
                    ctxHitCount = ctxHitCount + 1
                    cmsItem.Visible = useFlag
                    cmsItem.DisplayStyle = ToolStripItemDisplayStyle.Text
                    cmsItem.ImageScaling = ToolStripItemImageScaling.None
                    If enableControl Then cmsItem.Enabled = enabledWanted
                    If doTextApply AndAlso (Not String.IsNullOrEmpty(targetText)) Then
                        cmsItem.Text = targetText
                    End If
                End If
            Next

            ' A name found nowhere throws before it reaches appliedSet, so a later call will
            ' attempt its text again.
            If Not hitAnyCtx Then
                Throw New InvalidOperationException(
                    "Menu item not found [index=" & idx.ToString() & "]" &
                    " [name=" & row.name & "]" &
                    " [text=" & row.text & "]" &
                    " [lvl=" & row.lvl.ToString() & "]" &
                    " [menuHit=" & hitMenu.ToString() & "]" &
                    " [ctxHitCount=" & ctxHitCount.ToString() & "]" &
                    " [ctxCount=" & ctxList.Count.ToString() & "]" &
                    " [ctxNames=" & ctxNames & "]" &
                    " [tableCount=" & table.Count.ToString() & "]" &
                    " [menu=" & menu.Name & "]" &
                    " [root=" & rootName & "]"
                )
            End If

            ' Only after the first successful text application step do we stop text re-application
            If doTextApply Then
                ' Recorded even when targetText was empty and nothing was written, so that row is
                ' not revisited for text.
                appliedSet.Add(row.name)
            End If

        Next
    End Sub

    ' Menu mode Dictionary (table) : Control and level control
    Private ReadOnly GateByTable As New Dictionary(Of List(Of MenuTable.T_MENU_CTRL), Dictionary(Of String, MenuTable.T_MENU_CTRL))()
    ' Menu mode Dictionary (table) : Text pending and already completed control
    Private ReadOnly TextAppliedByTable As New Dictionary(Of List(Of MenuTable.T_MENU_CTRL), HashSet(Of String))()

    '-----------------------------------------------------------------
    ' Get menu control row by sender name
    '-----------------------------------------------------------------
    Public Function GetMenuCtrl(table As List(Of MenuTable.T_MENU_CTRL), sender As Object) As MenuTable.T_MENU_CTRL
        ' Basic checks
        If table Is Nothing Then Throw New ArgumentNullException(NameOf(table))
        ' Builds the lookup here as well, so this works before any MenuMode call on the same list.
        EnsureCache(table)

        Dim item As ToolStripItem = TryCast(sender, ToolStripItem)
        If item Is Nothing Then Throw New InvalidOperationException("sender is not ToolStripItem")
        Dim dict As Dictionary(Of String, MenuTable.T_MENU_CTRL) = Nothing
        If Not GateByTable.TryGetValue(table, dict) Then
            Throw New InvalidOperationException("Gate cache not found")
        End If
        Dim row As MenuTable.T_MENU_CTRL = Nothing
        ' Matched by the sender's Name; a name not in the table throws KeyNotFoundException
        ' instead of returning Nothing.
        If Not dict.TryGetValue(item.Name, row) Then
            Throw New KeyNotFoundException("Menu not registered: " & item.Name)
        End If
        Return row

    End Function

    '-----------------------------------------------------------------
    ' Decide whether the menu control is allowed by level
    '-----------------------------------------------------------------
    Public Function IsMenuCtrlAllowed(row As MenuTable.T_MENU_CTRL, lvl As Integer) As Boolean
        ' Same rule as MenuMode's enabledWanted: use must be True and lvl at least row.lvl.
        If row Is Nothing Then Return False
        If Not row.use Then Return False
        If lvl < row.lvl Then Return False
        Return True
    End Function

    '-----------------------------------------------------------------
    ' Decide whether the menu control is allowed by level (show NG dialog if not)
    '-----------------------------------------------------------------
    Public Function AllowMenuCtrl(row As MenuTable.T_MENU_CTRL, lvl As Integer) As Boolean
        If IsMenuCtrlAllowed(row, lvl) Then Return True
        ' On refusal the current and required level names are reported before False is returned,
        ' so a click handler can simply exit on False.
        ShowLicenseNG(row, lvl)
        Return False
    End Function

    '-----------------------------------------------------------------
    ' Decide whether the menu is allowed by level
    '-----------------------------------------------------------------
    Public Function AllowMenu(table As List(Of MenuTable.T_MENU_CTRL), sender As Object, lvl As Integer) As Boolean
        ' Lookup and check in one call for click handlers; an unregistered or non-ToolStripItem
        ' sender throws from GetMenuCtrl rather than returning False.
        Dim row As MenuTable.T_MENU_CTRL = GetMenuCtrl(table, sender)
        Return AllowMenuCtrl(row, lvl)
    End Function

    '-----------------------------------------------------------------
    ' Get menu index
    '-----------------------------------------------------------------
    Public Function GetMenuIdx(table As List(Of MenuTable.T_MENU_CTRL), sender As Object) As Integer
        ' Same sender-to-row lookup as GetMenuCtrl, returning the row's idx field.
        If table Is Nothing Then Throw New ArgumentNullException(NameOf(table))
        EnsureCache(table)

        Dim item As ToolStripItem = TryCast(sender, ToolStripItem)
        If item Is Nothing Then Throw New InvalidOperationException("sender is not ToolStripItem")

        Dim dict As Dictionary(Of String, MenuTable.T_MENU_CTRL) = Nothing
        If Not GateByTable.TryGetValue(table, dict) Then
            Throw New InvalidOperationException("Gate cache not found")
        End If
        Dim row As MenuTable.T_MENU_CTRL = Nothing
        If Not dict.TryGetValue(item.Name, row) Then
            Throw New KeyNotFoundException("Menu not registered: " & item.Name)
        End If
        Return row.idx
    End Function

    '-----------------------------------------------------------------
    ' Ensure cache exists for this table
    '-----------------------------------------------------------------
    Private Sub EnsureCache(table As List(Of MenuTable.T_MENU_CTRL))
        ' Built once per list instance, compared by reference; rows added, removed or renamed in
        ' that list later are not reflected.
        If Not GateByTable.ContainsKey(table) Then
            Dim dict As New Dictionary(Of String, MenuTable.T_MENU_CTRL)(StringComparer.Ordinal)
            For idx As Integer = 0 To table.Count - 1
                Dim row As MenuTable.T_MENU_CTRL = table(idx)
                ' Nothing and unnamed rows are skipped here, while MenuMode rejects them with an
                ' exception.
                If row Is Nothing Then Continue For
                If String.IsNullOrEmpty(row.name) Then Continue For
                ' Ordinal comparison, so "mnuOpen" and "mnuopen" count as different names.
                If dict.ContainsKey(row.name) Then
                    Throw New InvalidOperationException("Duplicate menu name in same table: " & row.name)
                End If

                dict.Add(row.name, row)
            Next
            ' Stored only after the whole table passed, so a duplicate name throws again on every
            ' call.
            GateByTable.Add(table, dict)
        End If
    End Sub

    '-----------------------------------------------------------------
    ' Show NG license dialog
    '-----------------------------------------------------------------
    Private Sub ShowLicenseNG(row As MenuTable.T_MENU_CTRL, lvl As Integer)
        ' Example: current 2 and required 3 produce "Current : NORMAL / Required : PRO" in the
        ' text passed to CM.InfoMsg.
        Dim reqText As String = LevelToName(row.lvl)
        Dim curText As String = LevelToName(lvl)
        CM.InfoMsg("This feature is not available in your current license." & vbCrLf &
            "Current : " & curText & " / Required : " & reqText, "")
    End Sub

    '-----------------------------------------------------------------
    ' Level number -> name
    '-----------------------------------------------------------------
    Private Function LevelToName(lvl As Integer) As String
        Select Case lvl
            Case 1 ' TRIALVERSION
                Return "TRIAL"
            Case 2 ' NORMALVERSION
                Return "NORMAL"
            Case 3 ' PROFESSIONAL
                Return "PRO"
            Case 4 ' PROFESSIONALEX
                Return "PROEX"
            Case 0 ' NG
                Return "NG"
            Case Else
                ' Unknown levels fall back to their digits, e.g. 7 becomes "7".
                Return lvl.ToString()
        End Select
    End Function

    '-----------------------------------------------------------------
    ' Collect all ContextMenuStrip from control tree
    '-----------------------------------------------------------------
    Private Function CollectContextMenus(root As Control) As List(Of ContextMenuStrip)
        Dim list As New List(Of ContextMenuStrip)()
        If root Is Nothing Then Return list

        ' An explicit stack walks the whole tree without recursion; root's own ContextMenuStrip is
        ' included.
        Dim stack As New Stack(Of Control)()
        stack.Push(root)

        While stack.Count > 0
            Dim c As Control = stack.Pop()

            If c.ContextMenuStrip IsNot Nothing Then
                ' A strip shared by several controls is listed once, so MenuMode processes it once
                ' per row.
                If Not list.Contains(c.ContextMenuStrip) Then
                    list.Add(c.ContextMenuStrip)
                End If
            End If

            For Each child As Control In c.Controls
                stack.Push(child)
            Next
        End While

        Return list
    End Function

    '-----------------------------------------------------------------
    ' Find ToolStripItem (including dropdown children) by Name
    '-----------------------------------------------------------------
    Private Function FindItemByName(items As ToolStripItemCollection, name As String) As ToolStripItem
        ' Nothing collection or empty name returns Nothing, which MenuMode treats as no hit.
        If items Is Nothing Then Return Nothing
        If String.IsNullOrEmpty(name) Then Return Nothing

        For i As Integer = 0 To items.Count - 1
            Dim it As ToolStripItem = items(i)
            If it Is Nothing Then Continue For

            ' Depth-first: an item is compared before its drop-down children and the first match
            ' wins, so a later duplicate name is never reached.
            If String.Equals(it.Name, name, StringComparison.Ordinal) Then Return it

            Dim dd As ToolStripDropDownItem = TryCast(it, ToolStripDropDownItem)
            If dd IsNot Nothing Then
                Dim hit As ToolStripItem = FindItemByName(dd.DropDownItems, name)
                If hit IsNot Nothing Then Return hit
            End If
        Next

        Return Nothing
    End Function

End Module
