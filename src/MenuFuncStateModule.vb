' Decides whether a menu item, found by name in a MenuStrip, can be used right now. The item and
' every menu item above it in its drop-down chain must be both available and enabled; a missing
' strip, name or item gives False.
Option Strict On
Option Explicit On

Public Module MenuFuncStateModule

    ''' <summary>
    ''' MenuStrip上の指定メニュー項目が、ユーザー操作可能な状態かを安全に取得する。
    ''' 見つからない場合や名前指定が不正な場合は False を返す。
    ''' </summary>
    Public Function IsMenuFunctionEnabled(ByVal menuStrip As MenuStrip, ByVal itemName As String) As Boolean
        Dim mnu As ToolStripMenuItem

        If menuStrip Is Nothing Then
            Return False
        End If

        ' In Visual Basic, = "" is also True for Nothing, so a null name returns False as well.
        If itemName = "" Then
            Return False
        End If

        mnu = CM.FindMenuItemName(menuStrip, itemName)
        If mnu Is Nothing Then
            Return False
        End If

        Return GetEffectiveEnabled(mnu)
    End Function

    Private Function GetEffectiveEnabled(ByVal mnu As ToolStripMenuItem) As Boolean
        Dim node As ToolStripMenuItem
        Dim ts As ToolStripDropDown
        Dim parent As ToolStripMenuItem

        If mnu Is Nothing Then
            Return False
        End If

        If mnu.Available = False Then
            Return False
        End If

        If mnu.Enabled = False Then
            Return False
        End If

        node = mnu
        ' Each pass climbs one drop-down level and stops at a top-level item, whose owner is the
        ' MenuStrip rather than a ToolStripDropDown. An enabled Export item under a disabled File
        ' menu therefore yields False.
        Do
            ts = TryCast(node.Owner, ToolStripDropDown)
            If ts Is Nothing Then
                Exit Do
            End If

            parent = TryCast(ts.OwnerItem, ToolStripMenuItem)
            If parent Is Nothing Then
                Exit Do
            End If

            If parent.Available = False Then
                Return False
            End If

            If parent.Enabled = False Then
                Return False
            End If

            node = parent
        Loop

        Return True
    End Function

End Module
