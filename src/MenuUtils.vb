' Shows or hides one top-level context menu item from a rule table indexed by item name, then
' column; Visible and Enabled both take the rule value.
Imports System.Windows.Forms
Imports System

Public Module MenuUtils

    Public Sub ApplyTopMenuByRule(ctx As ContextMenuStrip,
                              col As Integer,
                              menuName As String,
                              rules As Dictionary(Of String, Boolean()))
        If ctx Is Nothing OrElse rules Is Nothing Then Exit Sub

        ' rules[menuName][col]
        Dim arr As Boolean() = Nothing
        Dim enabled As Boolean = False

        ' Missing rule, Nothing array or out-of-range column leaves False, hiding the item; e.g.
        ' {True, False} with col 1 or 5 hides it.
        If rules.TryGetValue(menuName, arr) AndAlso arr IsNot Nothing _
       AndAlso col >= 0 AndAlso col < arr.Length Then
            enabled = arr(col)
        End If

        ' item named "menuName"
        Dim target As ToolStripItem = Nothing
        ' Only direct children are searched; no match leaves the menu unchanged.
        For Each it As ToolStripItem In ctx.Items
            If String.Equals(it.Name, menuName, StringComparison.Ordinal) Then
                target = it
                Exit For
            End If
        Next

        If target IsNot Nothing Then
            target.Visible = enabled            ' ON=VISIBLE / OFF=NON
            target.Enabled = enabled            ' (option) Enable by rules
        End If
    End Sub


End Module
