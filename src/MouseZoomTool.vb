' Keeps one magnifier window (MouseZoomForm) tied to an owner form and a target control, and adds
' four menu items under a parent menu that the host supplies. Initialize binds the three objects,
' hooks their events and builds the menus. Terminate undoes all of it and also runs when the owner
' form closes. Scale, position, invert-cross and cursor offset live in module fields: the setters
' push them to a live zoom form, and ShowZoomForm pushes them again, so they survive closing and
' reopening. Menu clicks pass the host's allowMenuCheck gate before calling the public setters,
' and owner-form events re-run ApplyOwnerState, which hides or reshows the window while the Show
' item stays checked.
Option Strict On
Option Explicit On

Imports System.Windows.Forms
Public Module MouseZoomTool
    ''' <summary>
    ''' Raised only through ReportError, and only with non-blank messages; exceptions thrown by
    ''' subscribers are swallowed there.
    ''' </summary>
    Public Event ErrorOccurred(message As String)

    ''' <summary>
    ''' Names for the four top-level items; the scale and position sub-items get names built in
    ''' their own create methods.
    ''' </summary>
    Private Const MENU_SHOW_NAME As String = "mnuMouseZoomShow"
    Private Const MENU_ZOOM_NAME As String = "mnuMouseZoomZoom"
    Private Const MENU_POSITION_NAME As String = "mnuMouseZoomPosition"
    Private Const MENU_INVERT_CROSS_NAME As String = "mnuMouseZoomInvertCross"

    ''' <summary>
    ''' These settings are not reset by Terminate, so they carry over to the next Initialize.
    ''' </summary>
    Private zoomScale As Integer = MOUSE_ZOOM_DEFAULT_SCALE
    Private zoomPosition As MouseZoomPosition = MouseZoomPosition.TopRight
    Private flgInvertCross As Boolean = False
    ''' <summary>
    ''' Written by SetAvailable and forced back to True by each fresh Initialize.
    ''' </summary>
    Private zoomAvailable As Boolean = True
    Private positionMenuVisible As Boolean = True

    ''' <summary>
    ''' Nothing whenever no window exists; CloseZoomForm clears it before disposing the old form.
    ''' </summary>
    Private frmZoom As MouseZoomForm
    Private ownForm As Form
    Private zoomTarget As Control
    Private mnuParent As ToolStripMenuItem
    ''' <summary>
    ''' Host callback consulted on every menu click; after Terminate it is Nothing, and
    ''' IsMenuAllowed then treats every click as disallowed.
    ''' </summary>
    Private allowMenuCheck As Func(Of Boolean)

    Private mnuShow As ToolStripMenuItem
    Private mnuZoom As ToolStripMenuItem
    Private mnuPosition As ToolStripMenuItem
    Private mnuInvertCross As ToolStripMenuItem
    ''' <summary>
    ''' Hold the sub-items, each with its value in Tag; the click handlers and UpdateMenuState read
    ''' the values back from there.
    ''' </summary>
    Private mnuScaleItems() As ToolStripMenuItem
    Private mnuPositionItems() As ToolStripMenuItem

    ''' <summary>
    ''' Stored so that a zoom form created later still receives the offset in ShowZoomForm.
    ''' </summary>
    Private cursorOffsetX As Integer
    Private cursorOffsetY As Integer

    ''' <summary>
    ''' True only while the form, control and parent menu are all set and undisposed; allowMenuCheck
    ''' is not part of the test.
    ''' </summary>
    Public ReadOnly Property IsInitialized() As Boolean
        Get
            Return ownForm IsNot Nothing AndAlso
                   Not ownForm.IsDisposed AndAlso
                   zoomTarget IsNot Nothing AndAlso
                   Not zoomTarget.IsDisposed AndAlso
                   mnuParent IsNot Nothing AndAlso
                   Not mnuParent.IsDisposed
        End Get
    End Property

    Public ReadOnly Property IsVisible() As Boolean
        Get
            Return frmZoom IsNot Nothing AndAlso
                   Not frmZoom.IsDisposed AndAlso
                   frmZoom.Visible
        End Get
    End Property

    Public ReadOnly Property Scale() As Integer
        Get
            Return zoomScale
        End Get
    End Property

    Public ReadOnly Property Position() As MouseZoomPosition
        Get
            Return zoomPosition
        End Get
    End Property

    Public ReadOnly Property InvertCross() As Boolean
        Get
            Return flgInvertCross
        End Get
    End Property

    ''' <summary>
    ''' Works before Initialize too: the values are kept and applied when a zoom form is next shown.
    ''' </summary>
    Public Sub SetCursorOffset(offsetX As Integer, offsetY As Integer)
        cursorOffsetX = offsetX
        cursorOffsetY = offsetY

        If frmZoom IsNot Nothing AndAlso
           Not frmZoom.IsDisposed Then
            frmZoom.SetCursorOffset(cursorOffsetX, cursorOffsetY)
        End If
    End Sub

    ''' <summary>
    ''' Silently does nothing if any argument is Nothing or already disposed.
    ''' </summary>
    Public Sub Initialize(targetForm As Form, targetControl As Control, parentMenu As ToolStripMenuItem, menuCheck As Func(Of Boolean))
        If targetForm Is Nothing OrElse
           targetForm.IsDisposed OrElse
           targetControl Is Nothing OrElse
           targetControl.IsDisposed OrElse
           parentMenu Is Nothing OrElse
           parentMenu.IsDisposed OrElse
           menuCheck Is Nothing Then Exit Sub

        ' The same three objects are already bound and alive, so only the check marks are
        ' refreshed; menus and handlers stay as they are, and menuCheck is not stored on this
        ' path.
        If ownForm Is targetForm AndAlso
           zoomTarget Is targetControl AndAlso
           mnuParent Is parentMenu AndAlso
           IsInitialized Then
            UpdateMenuState()
            Exit Sub
        End If

        ' Unbinds any previous form, control and menu first, so handlers are not attached twice
        ' and no items are left under the old parent.
        Terminate()

        zoomAvailable = True
        ownForm = targetForm
        zoomTarget = targetControl
        mnuParent = parentMenu
        allowMenuCheck = menuCheck

        CreateMenus()

        ' Owner-form moves, resizes (minimizing included) and visibility changes decide through
        ' ApplyOwnerState whether the window is hidden or reshown.
        AddHandler ownForm.LocationChanged, AddressOf ownForm_LayoutChanged
        AddHandler ownForm.Resize, AddressOf ownForm_LayoutChanged
        AddHandler ownForm.VisibleChanged, AddressOf ownForm_LayoutChanged
        AddHandler ownForm.FormClosed, AddressOf ownForm_FormClosed

        ' Target-control changes only re-lay out an existing zoom form; they never create or hide
        ' it.
        AddHandler zoomTarget.LocationChanged, AddressOf zoomTarget_LayoutChanged
        AddHandler zoomTarget.SizeChanged, AddressOf zoomTarget_LayoutChanged
        AddHandler zoomTarget.VisibleChanged, AddressOf zoomTarget_LayoutChanged
        AddHandler zoomTarget.ParentChanged, AddressOf zoomTarget_LayoutChanged

        UpdateMenuState()
    End Sub

    ''' <summary>
    ''' Can run with nothing bound, because each step checks for Nothing, so the repeat call from
    ''' FormClosed and the call at the start of Initialize do no harm.
    ''' </summary>
    Public Sub Terminate()
        CloseZoomForm()

        If ownForm IsNot Nothing Then
            RemoveHandler ownForm.LocationChanged, AddressOf ownForm_LayoutChanged
            RemoveHandler ownForm.Resize, AddressOf ownForm_LayoutChanged
            RemoveHandler ownForm.VisibleChanged, AddressOf ownForm_LayoutChanged
            RemoveHandler ownForm.FormClosed, AddressOf ownForm_FormClosed
        End If

        If zoomTarget IsNot Nothing Then
            RemoveHandler zoomTarget.LocationChanged, AddressOf zoomTarget_LayoutChanged
            RemoveHandler zoomTarget.SizeChanged, AddressOf zoomTarget_LayoutChanged
            RemoveHandler zoomTarget.VisibleChanged, AddressOf zoomTarget_LayoutChanged
            RemoveHandler zoomTarget.ParentChanged, AddressOf zoomTarget_LayoutChanged
        End If

        ' Must run before mnuParent is cleared below, because RemoveMenuItem needs mnuParent to
        ' detach each item.
        RemoveMenus()

        allowMenuCheck = Nothing
        mnuParent = Nothing
        zoomTarget = Nothing
        ownForm = Nothing
    End Sub

    ''' <summary>
    ''' Passing False hides the window but leaves Show checked, so a later True lets ApplyOwnerState
    ''' bring it back.
    ''' </summary>
    Public Sub SetAvailable(available As Boolean)
        zoomAvailable = available
        ApplyOwnerState()
    End Sub

    Public Sub SetPositionMenuVisible(visible As Boolean)
        positionMenuVisible = visible

        If mnuPosition IsNot Nothing AndAlso
           Not mnuPosition.IsDisposed Then
            mnuPosition.Visible = positionMenuVisible
        End If
    End Sub

    ''' <summary>
    ''' The Show check ends up mirroring the result, so a failed ShowZoomForm leaves it unchecked
    ''' even when visible was True.
    ''' </summary>
    Public Sub SetVisible(visible As Boolean)
        If Not IsInitialized Then Exit Sub

        Dim displayed As Boolean = False

        If visible Then
            displayed = ShowZoomForm()
        Else
            CloseZoomForm()
        End If

        If mnuShow IsNot Nothing AndAlso
           Not mnuShow.IsDisposed Then
            mnuShow.Checked = displayed
        End If
    End Sub

    ''' <summary>
    ''' Only 2, 4 and 8 are accepted; SetScale(3), for example, returns and leaves zoomScale
    ''' unchanged.
    ''' </summary>
    Public Sub SetScale(scale As Integer)
        Select Case scale
            Case 2, 4, 8
            Case Else
                Exit Sub
        End Select

        zoomScale = scale

        If frmZoom IsNot Nothing AndAlso
           Not frmZoom.IsDisposed Then
            frmZoom.SetScale(zoomScale)
        End If

        UpdateMenuState()
    End Sub

    ''' <summary>
    ''' pos is not validated; a value with no matching sub-item is stored, and UpdateMenuState then
    ''' checks none of the position items.
    ''' </summary>
    Public Sub SetPosition(pos As MouseZoomPosition)
        zoomPosition = pos

        If frmZoom IsNot Nothing AndAlso
           Not frmZoom.IsDisposed Then
            frmZoom.SetPosition(zoomPosition)
        End If

        UpdateMenuState()
    End Sub

    Public Sub SetInvertCross(invert As Boolean)
        flgInvertCross = invert

        If frmZoom IsNot Nothing AndAlso
           Not frmZoom.IsDisposed Then
            frmZoom.SetInvertCross(flgInvertCross)
        End If

        UpdateMenuState()
    End Sub

    ''' <summary>
    ''' Does nothing while the window is hidden or closed.
    ''' </summary>
    Public Sub RefreshZoom()
        If frmZoom IsNot Nothing AndAlso
           Not frmZoom.IsDisposed AndAlso
           frmZoom.Visible Then
            frmZoom.ForceUpdate()
        End If
    End Sub

    ''' <summary>
    ''' Needs mnuParent already set; the order of the Add calls gives the menu order Show, Zoom,
    ''' Position, Invert Cross.
    ''' </summary>
    Private Sub CreateMenus()
        mnuShow = New ToolStripMenuItem()
        mnuShow.Name = MENU_SHOW_NAME
        mnuShow.Text = "Show(&S)"
        mnuShow.DisplayStyle = ToolStripItemDisplayStyle.Text
        mnuShow.ImageScaling = ToolStripItemImageScaling.None
        ' CheckOnClick toggles Checked before the Click handler runs, and mnuShow_Click relies on
        ' that; the scale and position items get their checks from UpdateMenuState instead.
        mnuShow.CheckOnClick = True
        AddHandler mnuShow.Click, AddressOf mnuShow_Click

        mnuZoom = New ToolStripMenuItem()
        mnuZoom.Name = MENU_ZOOM_NAME
        mnuZoom.Text = "Zoom(&Z)"
        mnuZoom.DisplayStyle = ToolStripItemDisplayStyle.Text
        mnuZoom.ImageScaling = ToolStripItemImageScaling.None
        CreateScaleMenus()

        mnuPosition = New ToolStripMenuItem()
        mnuPosition.Name = MENU_POSITION_NAME
        mnuPosition.Text = "Position(&P)"
        mnuPosition.DisplayStyle = ToolStripItemDisplayStyle.Text
        mnuPosition.ImageScaling = ToolStripItemImageScaling.None
        mnuPosition.Visible = positionMenuVisible
        CreatePositionMenus()

        mnuInvertCross = New ToolStripMenuItem()
        mnuInvertCross.Name = MENU_INVERT_CROSS_NAME
        mnuInvertCross.Text = "Invert Cross(&I)"
        mnuInvertCross.DisplayStyle = ToolStripItemDisplayStyle.Text
        mnuInvertCross.ImageScaling = ToolStripItemImageScaling.None
        mnuInvertCross.CheckOnClick = True
        AddHandler mnuInvertCross.Click, AddressOf mnuInvertCross_Click

        mnuParent.DropDownItems.Add(mnuShow)
        mnuParent.DropDownItems.Add(mnuZoom)
        mnuParent.DropDownItems.Add(mnuPosition)
        mnuParent.DropDownItems.Add(mnuInvertCross)
    End Sub

    Private Sub CreateScaleMenus()
        ' This list must match the values SetScale accepts, or clicking the item would change
        ' nothing.
        Dim scales() As Integer = New Integer() {2, 4, 8}
        mnuScaleItems = New ToolStripMenuItem(scales.Length - 1) {}

        For i As Integer = 0 To scales.Length - 1
            Dim item As New ToolStripMenuItem()
            Dim scaleValue As Integer = scales(i)

            item.Name = "mnuMouseZoomX" & scaleValue.ToString()
            ' For 4 this gives Text "x4(&4)", with 4 as the access key, and Name "mnuMouseZoomX4".
            item.Text = "x" & scaleValue.ToString() & "(&" & scaleValue.ToString() & ")"
            item.DisplayStyle = ToolStripItemDisplayStyle.Text
            item.ImageScaling = ToolStripItemImageScaling.None
            item.Tag = scaleValue
            AddHandler item.Click, AddressOf mnuScale_Click

            mnuScaleItems(i) = item
            mnuZoom.DropDownItems.Add(item)
        Next
    End Sub

    Private Sub CreatePositionMenus()
        ' labels and values pair up by index, so both arrays must keep the same order.
        Dim labels() As String = New String() {"Top Left(&1)", "Top Right(&2)", "Bottom Left(&3)", "Bottom Right(&4)"}
        Dim values() As MouseZoomPosition = New MouseZoomPosition() {MouseZoomPosition.TopLeft, MouseZoomPosition.TopRight, MouseZoomPosition.BottomLeft, MouseZoomPosition.BottomRight}
        mnuPositionItems = New ToolStripMenuItem(values.Length - 1) {}

        For i As Integer = 0 To values.Length - 1
            Dim item As New ToolStripMenuItem()
            ' The enum name is used, e.g. "mnuMouseZoomTopLeft".
            item.Name = "mnuMouseZoom" & values(i).ToString()
            item.Text = labels(i)
            item.DisplayStyle = ToolStripItemDisplayStyle.Text
            item.ImageScaling = ToolStripItemImageScaling.None
            ' The enum is boxed in Tag; mnuPosition_Click and UpdateMenuState convert it with
            ' CInt.
            item.Tag = values(i)
            AddHandler item.Click, AddressOf mnuPosition_Click

            mnuPositionItems(i) = item
            mnuPosition.DropDownItems.Add(item)
        Next
    End Sub

    ''' <summary>
    ''' Unhooks every Click handler before the top-level items are detached and disposed, then
    ''' clears all menu fields so a later CreateMenus starts fresh.
    ''' </summary>
    Private Sub RemoveMenus()
        If mnuScaleItems IsNot Nothing Then
            For Each item As ToolStripMenuItem In mnuScaleItems
                If item IsNot Nothing Then
                    RemoveHandler item.Click, AddressOf mnuScale_Click
                End If
            Next
        End If

        If mnuPositionItems IsNot Nothing Then
            For Each item As ToolStripMenuItem In mnuPositionItems
                If item IsNot Nothing Then
                    RemoveHandler item.Click, AddressOf mnuPosition_Click
                End If
            Next
        End If

        If mnuShow IsNot Nothing Then
            RemoveHandler mnuShow.Click, AddressOf mnuShow_Click
        End If

        If mnuInvertCross IsNot Nothing Then
            RemoveHandler mnuInvertCross.Click, AddressOf mnuInvertCross_Click
        End If

        RemoveMenuItem(mnuShow)
        RemoveMenuItem(mnuZoom)
        RemoveMenuItem(mnuPosition)
        RemoveMenuItem(mnuInvertCross)

        mnuPositionItems = Nothing
        mnuScaleItems = Nothing
        mnuInvertCross = Nothing
        mnuPosition = Nothing
        mnuZoom = Nothing
        mnuShow = Nothing
    End Sub

    ''' <summary>
    ''' Already-disposed items are skipped; when the parent is gone the item is still disposed but
    ''' not detached.
    ''' </summary>
    Private Sub RemoveMenuItem(mnu As ToolStripMenuItem)
        If mnu Is Nothing OrElse mnu.IsDisposed Then Exit Sub

        If mnuParent IsNot Nothing AndAlso
           Not mnuParent.IsDisposed Then
            mnuParent.DropDownItems.Remove(mnu)
        End If

        mnu.Dispose()
    End Sub

    Private Function IsMenuAllowed() As Boolean
        If allowMenuCheck Is Nothing Then Return False
        Return allowMenuCheck.Invoke()
    End Function

    ''' <summary>
    ''' Reached after CheckOnClick has already flipped Checked, so mnuShow.Checked is the state the
    ''' user asked for.
    ''' </summary>
    Private Sub mnuShow_Click(sender As Object, e As EventArgs)
        If Not IsMenuAllowed() Then
            ' Checked has already been toggled by CheckOnClick, so it is set back to its previous
            ' state.
            mnuShow.Checked = Not mnuShow.Checked
            Exit Sub
        End If

        SetVisible(mnuShow.Checked)
    End Sub

    Private Sub mnuScale_Click(sender As Object, e As EventArgs)
        ' No CheckOnClick on these items, so a refused click has no check mark to undo.
        If Not IsMenuAllowed() Then Exit Sub

        Dim item As ToolStripMenuItem = TryCast(sender, ToolStripMenuItem)
        If item Is Nothing OrElse item.Tag Is Nothing Then Exit Sub

        SetScale(CInt(item.Tag))
    End Sub

    Private Sub mnuPosition_Click(sender As Object, e As EventArgs)
        If Not IsMenuAllowed() Then Exit Sub

        Dim item As ToolStripMenuItem = TryCast(sender, ToolStripMenuItem)
        If item Is Nothing OrElse item.Tag Is Nothing Then Exit Sub

        ' Tag holds the boxed enum, so it goes through CInt before being cast back to
        ' MouseZoomPosition.
        SetPosition(CType(CInt(item.Tag), MouseZoomPosition))
    End Sub

    Private Sub mnuInvertCross_Click(sender As Object, e As EventArgs)
        If mnuInvertCross Is Nothing OrElse
           mnuInvertCross.IsDisposed Then Exit Sub

        ' Restores the check from the stored flag rather than toggling back, so the item ends up
        ' matching the real setting.
        If Not IsMenuAllowed() Then
            mnuInvertCross.Checked = flgInvertCross
            Exit Sub
        End If

        SetInvertCross(mnuInvertCross.Checked)
    End Sub

    Private Sub ownForm_LayoutChanged(sender As Object, e As EventArgs)
        ApplyOwnerState()
    End Sub

    Private Sub zoomTarget_LayoutChanged(sender As Object, e As EventArgs)
        If frmZoom IsNot Nothing AndAlso
           Not frmZoom.IsDisposed Then
            frmZoom.RefreshLayout()
        End If
    End Sub

    ''' <summary>
    ''' Closing the owner tears down the zoom form, handlers and menus.
    ''' </summary>
    Private Sub ownForm_FormClosed(sender As Object, e As FormClosedEventArgs)
        Terminate()
    End Sub

    ''' <summary>
    ''' Returns False if the module is unbound, the owner cannot show it, or either zoom-form step
    ''' fails; callers use that result to uncheck Show.
    ''' </summary>
    Private Function ShowZoomForm() As Boolean
        If Not IsInitialized Then Return False
        If Not CanShowZoomForm() Then Return False

        ' An existing form is reused; a new one is created only after it was closed or disposed.
        If frmZoom Is Nothing OrElse
           frmZoom.IsDisposed Then
            frmZoom = New MouseZoomForm()
        End If

        ' All stored settings are pushed every time, so a freshly created form matches the
        ' module's state.
        frmZoom.SetScale(zoomScale)
        frmZoom.SetInvertCross(flgInvertCross)
        frmZoom.SetCursorOffset(cursorOffsetX, cursorOffsetY)
        ' The context is set before PrepareCaptureExclusion and before Show, so the form has its
        ' owner and target when those calls run.
        frmZoom.SetContext(ownForm, zoomTarget, zoomPosition)

        ' On failure the form's message is reported and the form is closed and disposed, so the
        ' next attempt starts with a new instance.
        If Not frmZoom.PrepareCaptureExclusion() Then
            ReportError(frmZoom.LastErrorMessage)
            CloseZoomForm()
            Return False
        End If

        If Not frmZoom.Visible Then
            ' Shown with ownForm as its owner, and only if not already visible.
            frmZoom.Show(ownForm)
        End If

        frmZoom.RefreshLayout()

        If Not frmZoom.StartUpdate() Then
            ReportError(frmZoom.LastErrorMessage)
            CloseZoomForm()
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' The field is cleared before StopUpdate and Close, so any call that reaches here while
    ''' closing sees Nothing and returns.
    ''' </summary>
    Private Sub CloseZoomForm()
        If frmZoom Is Nothing Then Exit Sub

        Dim zoom As MouseZoomForm = frmZoom
        frmZoom = Nothing

        If zoom.IsDisposed Then Exit Sub

        zoom.StopUpdate()
        zoom.Close()
        zoom.Dispose()
    End Sub

    ''' <summary>
    ''' The Show check holds the user's wish. Minimizing the owner makes CanShowZoomForm False, so
    ''' the window stops updating and hides while Show stays checked; restoring it raises Resize,
    ''' finds the window hidden and shows it again.
    ''' </summary>
    Private Sub ApplyOwnerState()
        If mnuShow Is Nothing OrElse
           Not mnuShow.Checked Then Exit Sub

        If Not CanShowZoomForm() Then
            If frmZoom IsNot Nothing AndAlso
               Not frmZoom.IsDisposed Then
                frmZoom.StopUpdate()
                frmZoom.Hide()
            End If
            Exit Sub
        End If

        If frmZoom Is Nothing OrElse
           frmZoom.IsDisposed OrElse
           Not frmZoom.Visible Then
            ' A failed show unchecks Show, so later layout events stop retrying.
            If Not ShowZoomForm() Then
                If mnuShow IsNot Nothing AndAlso
                   Not mnuShow.IsDisposed Then
                    mnuShow.Checked = False
                End If
            End If
            Exit Sub
        End If

        frmZoom.RefreshLayout()
    End Sub

    ''' <summary>
    ''' Owner hidden or minimized, zoom unavailable, or form or control gone: any one of these
    ''' blocks showing.
    ''' </summary>
    Private Function CanShowZoomForm() As Boolean
        If Not zoomAvailable Then Return False
        If ownForm Is Nothing OrElse
           ownForm.IsDisposed Then Return False
        If zoomTarget Is Nothing OrElse
           zoomTarget.IsDisposed Then Return False
        If Not ownForm.Visible Then Return False
        If ownForm.WindowState = FormWindowState.Minimized Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Reports at once, but posts the shutdown to the owner's UI thread through BeginInvoke, so the
    ''' zoom form is closed only after the current call has returned.
    ''' </summary>
    Friend Sub HandleZoomRuntimeError(message As String)
        ReportError(message)

        If ownForm IsNot Nothing AndAlso
           Not ownForm.IsDisposed AndAlso
           ownForm.IsHandleCreated Then
            Try
                ' BeginInvoke throws InvalidOperationException if the handle is lost between the
                ' check and the call; the shutdown is then skipped.
                ownForm.BeginInvoke(New Action(AddressOf DisableZoomAfterError))
            Catch ex As InvalidOperationException
            End Try
        End If
    End Sub

    Private Sub DisableZoomAfterError()
        If mnuShow IsNot Nothing AndAlso
           Not mnuShow.IsDisposed Then
            mnuShow.Checked = False
        End If

        CloseZoomForm()
    End Sub

    ''' <summary>
    ''' Blank messages are dropped, and an exception from a subscriber is swallowed so it cannot
    ''' escape into the show, close or error path that called this.
    ''' </summary>
    Private Sub ReportError(message As String)
        If String.IsNullOrWhiteSpace(message) Then Exit Sub

        Try
            RaiseEvent ErrorOccurred(message)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Exactly one scale item is checked only when zoomScale is 2, 4 or 8, and one position item
    ''' only when zoomPosition is one of the four listed; positions are compared as integers.
    ''' </summary>
    Private Sub UpdateMenuState()
        If mnuScaleItems IsNot Nothing Then
            For Each item As ToolStripMenuItem In mnuScaleItems
                If item Is Nothing OrElse item.Tag Is Nothing Then Continue For
                item.Checked = (CInt(item.Tag) = zoomScale)
            Next
        End If

        If mnuPositionItems IsNot Nothing Then
            For Each item As ToolStripMenuItem In mnuPositionItems
                If item Is Nothing OrElse item.Tag Is Nothing Then Continue For
                item.Checked = (CInt(item.Tag) = CInt(zoomPosition))
            Next
        End If

        If mnuInvertCross IsNot Nothing AndAlso
           Not mnuInvertCross.IsDisposed Then
            mnuInvertCross.Checked = flgInvertCross
        End If
    End Sub

End Module
