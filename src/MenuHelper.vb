' Builds a ToolStripMenuItem with its Click handler attached, sets and shows a shortcut only when
' one other than Keys.None is given, and applies the initial enabled state.
Imports System.Windows.Forms

Public Module MenuHelper
    Public Function CreateMenuItem(text As String,
    handler As EventHandler,
    Optional shortcutKeys As Keys = Keys.None,
    Optional enabled As Boolean = True) As ToolStripMenuItem

        Dim mi As New ToolStripMenuItem(text)
        AddHandler mi.Click, handler

        If shortcutKeys <> Keys.None Then
            mi.ShortcutKeys = shortcutKeys
            mi.ShowShortcutKeys = True
        End If

        mi.Enabled = enabled

        Return mi
    End Function

End Module
