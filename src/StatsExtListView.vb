' Extends the WinForms ListView with Win32 messages so that callers can hide or show group
' headers, detect points on them and follow horizontal scrolling. In WndProc, left presses and
' double clicks that land on a group header are dropped before the base control sees them. After
' base processing, horizontal scroll and tilt-wheel messages raise HorizontalScrollChanged.
' Whenever a handle is created, the list view's header child window is subclassed by a nested
' NativeWindow, and its right-button releases come back as ColumnHeaderRightClick; the subclass is
' released when the handle is destroyed. Group visibility is changed in two messages: the group id
' is read by index, then the state is set by id.
Imports System.Runtime.InteropServices

Friend Class StatsExtListView : Inherits ListView
    Private Const WM_LBUTTONDOWN As Integer = &H201
    Private Const WM_LBUTTONDBLCLK As Integer = &H203
    Private Const WM_RBUTTONUP As Integer = &H205
    Private Const WM_HSCROLL As Integer = &H114
    Private Const WM_MOUSEHWHEEL As Integer = &H20E
    Private Const SB_HORZ As Integer = 0

    Private Const LVM_FIRST As Integer = &H1000
    Private Const LVM_HITTEST As Integer = LVM_FIRST + 18
    Private Const LVM_GETHEADER As Integer = LVM_FIRST + 31
    Private Const LVM_SETGROUPINFO As Integer = LVM_FIRST + 147
    Private Const LVM_GETGROUPINFOBYINDEX As Integer = LVM_FIRST + 153
    Private Const LVHT_EX_GROUP_HEADER As UInt32 = 268435456 ' &H10000000
    Private Const LVGF_STATE As UInt32 = &H4
    Private Const LVGF_GROUPID As UInt32 = &H10
    Private Const LVGS_NOHEADER As UInt32 = &H4

    ''' <summary>
    ''' Laid out sequentially to match the native group record; cbSize must hold its marshaled size
    ''' before it is sent, as SetGroupHeaderVisible does.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure LVGROUP
        Public cbSize As UInt32
        Public mask As UInt32
        Public pszHeader As IntPtr
        Public cchHeader As Int32
        Public pszFooter As IntPtr

        Public cchFooter As Integer
        Public iGroupId As Integer

        Public stateMask, state, uAlign As UInt32
        Public pszSubtitle As IntPtr
        Public cchSubtitle As UInt32

        Public pszTask As IntPtr
        Public cchTask As UInt32
        Public pszDescriptionTop As IntPtr
        Public cchDescriptionTop As UInt32

        Public pszDescriptionBottom As IntPtr
        Public cchDescriptionBottom As UInt32
        Public iTitleImage As Integer
        Public iExtendedImage As Integer

        Public iFirstItem As Integer
        Public cItems As UInt32
        Public pszSubsetTitle As IntPtr
        Public cchSubsetTitle As UInt32
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Private Structure LVHITTESTINFO
        Public x As Integer
        Public y As Integer
        Public flags As UInt32
        Public iItem As Integer
        Public iSubItem As Integer
        Public iGroup As Integer
    End Structure

    ''' <summary>
    ''' These SendMessage aliases differ only in how lParam is marshaled: a hit-test record by
    ''' reference, a raw pointer, or a group record by reference.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="SendMessage", CharSet:=CharSet.Auto)>
    Private Shared Function SendMessageHitTest(hWnd As IntPtr, msg As Integer, wParam As IntPtr, ByRef lParam As LVHITTESTINFO) As IntPtr
    End Function

    <DllImport("user32.dll", EntryPoint:="SendMessage", CharSet:=CharSet.Auto)>
    Private Shared Function SendMessageHandle(hWnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
    End Function

    <DllImport("user32.dll", EntryPoint:="SendMessage", CharSet:=CharSet.Unicode)>
    Private Shared Function SendMessageGroup(hWnd As IntPtr, msg As Integer, wParam As IntPtr, ByRef lParam As LVGROUP) As IntPtr
    End Function

    <DllImport("user32.dll")>
    Private Shared Function GetScrollPos(hWnd As IntPtr, nBar As Integer) As Integer
    End Function

    Public Event HorizontalScrollChanged As EventHandler
    Public Event ColumnHeaderRightClick As MouseEventHandler

    ''' <summary>
    ''' Set only while a handle exists and the list view returned a header handle; Nothing
    ''' otherwise.
    ''' </summary>
    Private headerWindow As StatsExtHeaderNativeWindow

    ''' <summary>
    ''' Before the handle exists this does nothing, and the request is not remembered for later;
    ''' enable goes in wParam as 1 or 0.
    ''' </summary>
    Friend Sub SetStatsRedraw(enable As Boolean)
        If IsHandleCreated Then
            SendMessageHandle(Handle, 11, New IntPtr(If(enable, 1, 0)), IntPtr.Zero)
        End If
    End Sub

    Protected Overrides Sub OnHandleCreated(e As EventArgs)
        DoubleBuffered = True
        MyBase.OnHandleCreated(e)
        AttachHeaderWindow()
    End Sub

    Protected Overrides Sub OnHandleDestroyed(e As EventArgs)
        ' The header is released before the base handler runs, so the subclass does not outlive
        ' the list view's handle.
        DetachHeaderWindow()
        MyBase.OnHandleDestroyed(e)
    End Sub

    ''' <summary>
    ''' Any earlier subclass is released first, so a re-created handle never leaves a stale header
    ''' handle assigned.
    ''' </summary>
    Private Sub AttachHeaderWindow()
        DetachHeaderWindow()

        Dim nativeWindowHandle As IntPtr = SendMessageHandle(Handle, LVM_GETHEADER, IntPtr.Zero, IntPtr.Zero)

        If nativeWindowHandle <> IntPtr.Zero Then
            headerWindow = New StatsExtHeaderNativeWindow(Me)
            headerWindow.AssignHandle(nativeWindowHandle)
        End If
    End Sub

    Private Sub DetachHeaderWindow()
        If headerWindow IsNot Nothing Then
            headerWindow.ReleaseHandle()
            headerWindow = Nothing
        End If
    End Sub

    Friend Sub RaiseColumnHeaderRightClick()
        ' Uses the cursor's current position, converted to list view client coordinates, rather
        ' than the message coordinates, so X and Y are relative to the list view and not to the
        ' header.
        Dim clientPosition As Point = PointToClient(Cursor.Position)
        RaiseEvent ColumnHeaderRightClick(Me, New MouseEventArgs(MouseButtons.Right, 1, clientPosition.X, clientPosition.Y, 0))
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        ' Left presses and double clicks on a group header return without calling the base
        ' WndProc, so the base control never receives them; the position comes from the cursor,
        ' not from the message.
        If m.Msg = WM_LBUTTONDOWN OrElse m.Msg = WM_LBUTTONDBLCLK Then
            Dim clientPosition As Point = PointToClient(Cursor.Position)
            If IsGroupHeader(clientPosition.X, clientPosition.Y) Then
                Return
            End If
        End If

        MyBase.WndProc(m)

        ' Raised after base processing, so a handler that calls GetHorizontalScrollPosition reads
        ' the updated position.
        If m.Msg = WM_HSCROLL OrElse m.Msg = WM_MOUSEHWHEEL Then
            RaiseEvent HorizontalScrollChanged(Me, EventArgs.Empty)
        End If
    End Sub

    Public Function GetHorizontalScrollPosition() As Integer
        ' Zero is the horizontal bar, the same value as SB_HORZ. Without user32 (Mono) it reads 0.
        Try
            Return GetScrollPos(Handle, SB_HORZ)
        Catch ex As TypeLoadException
            Return 0
        End Try
    End Function

    Public Sub SetGroupHeaderVisible(groupIndex As Integer, visible As Boolean)
        ' Negative and out-of-range indexes are ignored without any message being sent.
        If groupIndex < 0 OrElse groupIndex >= Groups.Count Then
            Return
        End If

        Dim group As New LVGROUP()
        group.cbSize = CUInt(Marshal.SizeOf(GetType(LVGROUP)))

        group.mask = LVGF_GROUPID

        ' The setter takes a group id, not an index, so the id is read first. A result of zero
        ' means the group could not be read.
        If SendMessageGroup(Handle, LVM_GETGROUPINFOBYINDEX, New IntPtr(groupIndex), group) = IntPtr.Zero Then
            Return
        End If

        ' The same record is reused with its mask switched to state only, and stateMask limits the
        ' change to the no-header bit, so the group's other state bits stay as they are.
        group.mask = LVGF_STATE
        group.stateMask = LVGS_NOHEADER

        ' Example: visible False sends state &H4 under mask &H4, which sets the bit; visible True
        ' sends state 0 under the same mask, which clears it.
        If visible Then
            group.state = 0
        Else
            group.state = LVGS_NOHEADER
        End If

        ' wParam carries the id read above, not groupIndex.
        SendMessageGroup(Handle, LVM_SETGROUPINFO, New IntPtr(group.iGroupId), group)
    End Sub

    ''' <summary>
    ''' Expects a point in list view client coordinates, the same space WndProc uses after
    ''' PointToClient.
    ''' </summary>
    Public Function IsGroupHeaderAt(point As Point) As Boolean
        Return IsGroupHeader(point.X, point.Y)
    End Function

    Private Function IsGroupHeader(x As Integer, y As Integer) As Boolean
        Dim hitTest As New LVHITTESTINFO With {.x = x, .y = y}
        SendMessageHitTest(Handle, LVM_HITTEST, New IntPtr(-1), hitTest)

        ' Only the group-header bit decides the answer, whatever other flag bits the control sets
        ' at the same time.
        Return (hitTest.flags And LVHT_EX_GROUP_HEADER) = LVHT_EX_GROUP_HEADER
    End Function

    ''' <summary>
    ''' Holds the owning list view so that messages seen by the header window can be forwarded to
    ''' it.
    ''' </summary>
    Private Class StatsExtHeaderNativeWindow : Inherits NativeWindow
        Private owner As StatsExtListView

        Public Sub New(listView As StatsExtListView)
            owner = listView
        End Sub

        Protected Overrides Sub WndProc(ByRef m As Message)
            ' The base handler runs first, so the header finishes handling the release before the
            ' event is raised.
            MyBase.WndProc(m)

            If m.Msg = WM_RBUTTONUP Then
                owner.RaiseColumnHeaderRightClick()
            End If
        End Sub
    End Class

End Class
