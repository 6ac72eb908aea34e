''' <summary>
''' Keeps WinForms tool strips, menu strips, status strips, context menus and their drop-downs sized
''' for the monitor's DPI. It captures each control's design-time measurements once and recomputes
''' them from that baseline on every DPI change. InitializeToolStripDpi and
''' RegisterContextMenuStripDpi walk or register the controls and store their baselines in weak
''' tables keyed by control. ApplyToolStripDpiStartup and ApplyToolStripDpiChange then call
''' ApplyToolStripDpiCore, which writes each value as baseline × newDpi / designDpi, so repeated
''' changes never compound rounding. Context menus and drop-downs are also corrected lazily when
''' they open, through the framework's non-public RescaleConstantsForDpi and a per-strip applied-DPI
''' record. Capture must run before the first apply, because every scaling step skips a control that
''' has no stored baseline.
''' </summary>
Public Module DpiScaleModule
    ''' <summary>
    ''' Common design DPIs. 192 is the default design DPI for the scaling helpers below, so a value
    ''' of 48 written at 192 becomes 24 at 96 and 36 at 144.
    ''' </summary>
    Public Const DESIGN_DPI_96 As Integer = 96
    Public Const DESIGN_DPI_192 As Integer = 192

    ''' <summary>
    ''' Fallback DPI used when a container is missing or reports a non-positive auto-scale width. It
    ''' is also the reference DPI for the 16×16 check image and the 12-pixel gradient width.
    ''' </summary>
    Private Const DEFAULT_CURRENT_AUTOSCALE_DPI As Integer = 96
    Private Const USE_FRAMEWORK48_TOOLSTRIP_COMPAT As Boolean = True
    ''' <summary>
    ''' Width in pixels at 96 DPI of each gradient band drawn at the edges of a context menu's image
    ''' margin. RenderContextMenuImageMarginDpi scales it by the menu's applied DPI.
    ''' </summary>
    Private Const TOOLSTRIP_IMAGE_MARGIN_GRADIENT_WIDTH_96 As Integer = 12
    ''' <summary>
    ''' Baseline tables keyed weakly by control, so an entry disappears with its control and never
    ''' keeps it alive. Add throws on an existing key, which is why every capture checks TryGetValue
    ''' first. The first captured value is therefore kept for the control's lifetime.
    ''' </summary>
    Private ReadOnly fixedStatusSize As New System.Runtime.CompilerServices.ConditionalWeakTable(Of ToolStripItem, T_FIXED_STATUS_SIZE)
    Private ReadOnly toolStripItemSize As New System.Runtime.CompilerServices.ConditionalWeakTable(Of ToolStripItem, T_TOOLSTRIP_ITEM_SIZE)
    Private ReadOnly toolStripSize As New System.Runtime.CompilerServices.ConditionalWeakTable(Of ToolStrip, T_TOOLSTRIP_SIZE)
    Private ReadOnly menuItemPadding As New System.Runtime.CompilerServices.ConditionalWeakTable(Of ToolStripItem, T_MENU_ITEM_PADDING)
    Private ReadOnly menuStripPadding As New System.Runtime.CompilerServices.ConditionalWeakTable(Of MenuStrip, T_MENU_STRIP_PADDING)
    ''' <summary>
    ''' Per-root context holding the design DPI used for all scaling under that root and the context
    ''' menus registered to it.
    ''' </summary>
    Private ReadOnly toolStripDpiContext As New System.Runtime.CompilerServices.ConditionalWeakTable(Of ContainerControl, T_TOOLSTRIP_DPI_CONTEXT)
    ''' <summary>
    ''' Per-menu font baseline and last applied DPI, read by the Opening handler and by
    ''' ApplyContextMenuStripDpi.
    ''' </summary>
    Private ReadOnly contextMenuDpiState As New System.Runtime.CompilerServices.ConditionalWeakTable(Of ContextMenuStrip, T_CONTEXT_MENU_DPI_STATE)
    ''' <summary>
    ''' Last DPI each drop-down was rescaled to, so the next open rescales from that value rather
    ''' than from the design DPI.
    ''' </summary>
    Private ReadOnly dropDownDpiState As New System.Runtime.CompilerServices.ConditionalWeakTable(Of ToolStripDropDown, T_DROPDOWN_DPI_STATE)
    ''' <summary>
    ''' Marks renderers that already carry the image-margin handler; the stored value is only a
    ''' placeholder object.
    ''' </summary>
    Private ReadOnly contextMenuRendererDpiAttached As New System.Runtime.CompilerServices.ConditionalWeakTable(Of ToolStripRenderer, Object)

    ''' <summary>
    ''' The control's DeviceDpi. A WinForms without that property (Mono) gives the screen DPI.
    ''' </summary>
    Public Function GetDeviceDpi(ctrl As Control) As Integer
        Try
            Return ReadDeviceDpi(ctrl)
        Catch ex As MissingMethodException
            Using g As Graphics = ctrl.CreateGraphics()
                Return CInt(g.DpiX)
            End Using
        End Try
    End Function

    ''' <summary>
    ''' NoInlining keeps the DeviceDpi reference in its own method. A missing property then fails
    ''' when this method is compiled at the call inside GetDeviceDpi's Try, where it can be caught,
    ''' instead of when GetDeviceDpi itself is compiled.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Private Function ReadDeviceDpi(ctrl As Control) As Integer
        Return ctrl.DeviceDpi
    End Function

    ''' <summary>
    ''' Takes the width of CurrentAutoScaleDimensions as the current DPI. A null target, or a width
    ''' of zero or less after CInt rounding, yields defaultDpi.
    ''' </summary>
    Public Function GetCurrentAutoScaleDpi(target As [ContainerControl],
                                   Optional defaultDpi As Integer = DEFAULT_CURRENT_AUTOSCALE_DPI) As Integer
        Dim currentDpi As Integer = defaultDpi
        If target IsNot Nothing Then
            currentDpi = CInt(target.CurrentAutoScaleDimensions.Width)
        End If
        If currentDpi <= 0 Then currentDpi = defaultDpi
        Return currentDpi
    End Function

    ''' <summary>
    ''' Scales a length written at designDpi to the container's current auto-scale DPI, never
    ''' returning less than 1. Example: 40 at design 192 with current 144 gives 40×144/192 = 30. A
    ''' non-positive designDpi skips scaling and only clamps to 1. CInt rounds halves to even, so
    ''' 2.5 becomes 2.
    ''' </summary>
    Public Function ScaleHeightByCurrentDpi(baseHeight As Integer,
                                   target As [ContainerControl],
                                   Optional designDpi As Integer = DESIGN_DPI_192,
                                   Optional defaultDpi As Integer = DEFAULT_CURRENT_AUTOSCALE_DPI) As Integer
        If designDpi <= 0 Then Return Math.Max(1, baseHeight)
        Dim currentDpi = GetCurrentAutoScaleDpi(target, defaultDpi)
        Return Math.Max(1, CInt(CSng(baseHeight) * CSng(currentDpi) / designDpi))
    End Function

    ''' <summary>
    ''' Same computation as ScaleHeightByCurrentDpi, applied to a width.
    ''' </summary>
    Public Function ScaleWidthByCurrentDpi(baseWidth As Integer,
                                   target As [ContainerControl],
                                   Optional designDpi As Integer = DESIGN_DPI_192,
                                   Optional defaultDpi As Integer = DEFAULT_CURRENT_AUTOSCALE_DPI) As Integer
        If designDpi <= 0 Then Return Math.Max(1, baseWidth)
        Dim currentDpi = GetCurrentAutoScaleDpi(target, defaultDpi)
        Return Math.Max(1, CInt(CSng(baseWidth) * CSng(currentDpi) / designDpi))
    End Function

    ''' <summary>
    ''' Scales from designDpi to an explicit currentDpi in double precision. A non-positive DPI on
    ''' either side returns the width clamped to at least 1. Example: the 12-pixel gradient width
    ''' with current 144 and design 96 gives 18.
    ''' </summary>
    Public Function ScaleWidthByDpi(baseWidth As Integer,
                                    currentDpi As Integer,
                                    Optional designDpi As Integer = DESIGN_DPI_192) As Integer
        If currentDpi <= 0 OrElse designDpi <= 0 Then Return Math.Max(1, baseWidth)
        Return Math.Max(1, CInt(CDbl(baseWidth) * CDbl(currentDpi) / designDpi))
    End Function

    ''' <summary>
    ''' Scales width and height independently by the same factor. Each side is clamped to at least
    ''' 1, so a zero-sized baseline comes back as 1×1.
    ''' </summary>
    Public Function ScaleSizeByCurrentDpi(baseSize As Size,
                                          target As [ContainerControl],
                                          Optional designDpi As Integer = DESIGN_DPI_192,
                                          Optional defaultDpi As Integer = DEFAULT_CURRENT_AUTOSCALE_DPI) As Size
        If designDpi <= 0 Then Return New Size(Math.Max(1, baseSize.Width), Math.Max(1, baseSize.Height))
        Dim currentDpi = GetCurrentAutoScaleDpi(target, defaultDpi)
        Dim w As Integer = Math.Max(1, CInt(CSng(baseSize.Width) * CSng(currentDpi) / designDpi))
        Dim h As Integer = Math.Max(1, CInt(CSng(baseSize.Height) * CSng(currentDpi) / designDpi))
        Return New Size(w, h)
    End Function

    ''' <summary>
    ''' Explicit-DPI form used for image scaling sizes, item sizes and the check image. Example:
    ''' 16×16 at current 144 and design 96 gives 24×24.
    ''' </summary>
    Public Function ScaleSizeByDpi(baseSize As Size,
                                   currentDpi As Integer,
                                   Optional designDpi As Integer = DESIGN_DPI_192) As Size
        If currentDpi <= 0 OrElse designDpi <= 0 Then Return New Size(Math.Max(1, baseSize.Width), Math.Max(1, baseSize.Height))
        Dim w As Integer = Math.Max(1, CInt(CDbl(baseSize.Width) * CDbl(currentDpi) / designDpi))
        Dim h As Integer = Math.Max(1, CInt(CDbl(baseSize.Height) * CDbl(currentDpi) / designDpi))
        Return New Size(w, h)
    End Function

    ''' <summary>
    ''' Scales a font size by currentDpi / baseDpi with no minimum. Any non-positive input returns
    ''' baseFontSize unchanged. Example: 9 at base 96 and current 144 gives 13.5.
    ''' </summary>
    Public Function ScaleFontSizeByDpi(baseFontSize As Single,
                                       currentDpi As Integer,
                                       baseDpi As Integer) As Single
        If baseFontSize <= 0 OrElse currentDpi <= 0 OrElse baseDpi <= 0 Then Return baseFontSize
        Return CSng(CDbl(baseFontSize) * CDbl(currentDpi) / baseDpi)
    End Function

    ''' <summary>
    ''' Returns both the design DPI (the AutoScaleDimensions width) and the current DPI for a
    ''' container. Each is replaced by defaultDpi when it is missing or not positive.
    ''' </summary>
    Public Function GetAutoScaleDpi(target As [ContainerControl],
                                    Optional defaultDpi As Integer = DEFAULT_CURRENT_AUTOSCALE_DPI) As T_DPI_INFO
        Dim DpiInfo As T_DPI_INFO
        DpiInfo.DesignDpi = defaultDpi
        DpiInfo.CurrentDpi = defaultDpi

        If target IsNot Nothing Then
            DpiInfo.DesignDpi = CInt(target.AutoScaleDimensions.Width)
            DpiInfo.CurrentDpi = GetCurrentAutoScaleDpi(target, defaultDpi)
        End If

        If DpiInfo.DesignDpi <= 0 Then DpiInfo.DesignDpi = defaultDpi
        If DpiInfo.CurrentDpi <= 0 Then DpiInfo.CurrentDpi = defaultDpi

        Return DpiInfo
    End Function

    ''' <summary>
    ''' Creates the root's DPI context only on the first call; later calls keep the stored DesignDpi
    ''' but still pass this call's designDpi to the capture pass. Capture skips controls already
    ''' recorded, so calling again after adding strips records only the new ones.
    ''' </summary>
    Public Sub InitializeToolStripDpi(root As ContainerControl,
                                      Optional designDpi As Integer = DESIGN_DPI_192)
        If root Is Nothing Then Return
        ' A non-positive design DPI falls back to 192.
        If designDpi <= 0 Then designDpi = DESIGN_DPI_192

        Dim ctx As T_TOOLSTRIP_DPI_CONTEXT = Nothing
        If Not toolStripDpiContext.TryGetValue(root, ctx) Then
            ctx = New T_TOOLSTRIP_DPI_CONTEXT
            ctx.DesignDpi = designDpi
            toolStripDpiContext.Add(root, ctx)
        End If

        InitializeToolStripDpiControls(root, designDpi)
    End Sub

    ''' <summary>
    ''' Context menus are not children of the form, so they must be registered here to receive DPI
    ''' updates from ApplyToolStripDpiCore and from their own Opening event. On first registration
    ''' the menu stores the root's font and the root's device DPI at that moment (StartupDpi), and
    ''' is brought to the root's design DPI. Registering again only updates the owning root.
    ''' </summary>
    Public Sub RegisterContextMenuStripDpi(root As ContainerControl,
                                           target As ContextMenuStrip)
        If root Is Nothing OrElse target Is Nothing Then Return

        Dim ctx As T_TOOLSTRIP_DPI_CONTEXT = Nothing
        If Not toolStripDpiContext.TryGetValue(root, ctx) Then
            ' Without a prior InitializeToolStripDpi, the design DPI comes from the root's
            ' AutoScaleDimensions width, falling back to 192.
            Dim designDpi As Integer = CInt(root.AutoScaleDimensions.Width)

            If designDpi <= 0 Then designDpi = DESIGN_DPI_192
            ctx = New T_TOOLSTRIP_DPI_CONTEXT
            ctx.DesignDpi = designDpi
            toolStripDpiContext.Add(root, ctx)
        End If


        ' Keeps the list free of duplicates so ApplyRegisteredContextMenuStrips visits each menu
        ' once.
        If Not ctx.ContextMenus.Contains(target) Then ctx.ContextMenus.Add(target)

        Dim state As T_CONTEXT_MENU_DPI_STATE = Nothing
        Dim stateAdded As Boolean = False
        If Not contextMenuDpiState.TryGetValue(target, state) Then
            state = New T_CONTEXT_MENU_DPI_STATE
            state.Root = root
            ' AppliedDpi starts at the design DPI because the steps below rescale the menu to it.
            state.AppliedDpi = ctx.DesignDpi
            ' StartupDpi is the denominator for all later font scaling: the root font's size is
            ' treated as correct for this DPI.
            state.StartupDpi = GetDeviceDpi(root)
            If state.StartupDpi <= 0 Then state.StartupDpi = ctx.DesignDpi
            state.BaseFontName = root.Font.Name
            state.BaseFontSize = root.Font.Size
            state.BaseFontStyle = root.Font.Style
            state.BaseFontUnit = root.Font.Unit
            state.BaseFontCharSet = root.Font.GdiCharSet
            contextMenuDpiState.Add(target, state)
            stateAdded = True
        Else
            state.Root = root
        End If

        CaptureToolStripSize(target)
        ' Item padding is read as being at StartupDpi and converted to design DPI. Example:
        ' padding 6 at startup 96 with design 192 becomes 12.
        CaptureContextMenuItemPadding(target, ctx.DesignDpi, state.StartupDpi)
        If stateAdded Then
            ' On first registration the framework constants are rescaled from 96 to the design
            ' DPI. If that reflection call fails, the method stops here and neither the Opening
            ' handler nor the renderer hook is attached.
            If Not RescaleToolStrip(target, 96, ctx.DesignDpi) Then Return
            ' Scaling from design to design writes the captured baselines back, so image size and
            ' item padding start at their design values.
            ScaleToolStripImage(target, ctx.DesignDpi, ctx.DesignDpi)
            ScaleContextMenuItemPadding(target, ctx.DesignDpi, ctx.DesignDpi)
        End If

        ' Removing first keeps exactly one subscription when the same menu is registered more than
        ' once.
        RemoveHandler target.Opening, AddressOf ContextMenuStrip_Opening_DpiSync
        AddHandler target.Opening, AddressOf ContextMenuStrip_Opening_DpiSync
        AttachContextMenuRendererDpi(target)
    End Sub

    ''' <summary>
    ''' Walks the whole control tree depth-first and records baselines for every ToolStrip found,
    ''' including strips nested in panels. Menu strips also record strip and item padding, and
    ''' status strips record their fixed-width labels. Every strip also gets drop-down handlers.
    ''' </summary>
    Private Sub InitializeToolStripDpiControls(root As Control,
                                               designDpi As Integer)
        For Each item As Control In root.Controls
            Dim ts As ToolStrip = TryCast(item, ToolStrip)
            If ts IsNot Nothing Then
                CaptureToolStripSize(ts)
                CaptureToolStripItemSizes(ts)

                Dim menu As MenuStrip = TryCast(ts, MenuStrip)
                If menu IsNot Nothing Then
                    CaptureMenuStripPadding(menu, designDpi)
                    CaptureMenuStripItemPadding(menu, designDpi)
                End If

                AttachToolStripDropDownDpiSync(ts)
                Dim sts As StatusStrip = TryCast(ts, StatusStrip)
                If sts IsNot Nothing Then
                    CaptureFixedStatusStripItemSizes(sts)
                End If
            End If

            ' Recursion continues into the children of any control, tool strips included.
            If item.HasChildren Then
                InitializeToolStripDpiControls(item, designDpi)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Prefers the DPI stored by InitializeToolStripDpi or RegisterContextMenuStripDpi, and
    ''' otherwise reads the AutoScaleDimensions width. A null root or a non-positive width gives
    ''' 192.
    ''' </summary>
    Public Function GetToolStripDesignDpi(root As ContainerControl) As Integer
        If root Is Nothing Then Return DESIGN_DPI_192

        Dim ctx As T_TOOLSTRIP_DPI_CONTEXT = Nothing
        If toolStripDpiContext.TryGetValue(root, ctx) Then Return ctx.DesignDpi

        Dim designDpi As Integer = CInt(root.AutoScaleDimensions.Width)
        If designDpi <= 0 Then designDpi = DESIGN_DPI_192
        Return designDpi
    End Function

    ''' <summary>
    ''' Has the framework rescale its own constants on every strip under root from oldDpi to newDpi.
    ''' It does nothing when either DPI is not positive or the two are equal, and the per-strip
    ''' result is ignored.
    ''' </summary>
    Public Sub ApplyToolStripInitialFrameworkDpi(root As ContainerControl,
                                                 oldDpi As Integer,
                                                 newDpi As Integer)
        If root Is Nothing OrElse oldDpi <= 0 OrElse newDpi <= 0 OrElse oldDpi = newDpi Then Return
        RescaleToolStripFamily(root, oldDpi, newDpi)
    End Sub

    ''' <summary>
    ''' Initial apply: scales everything from the stored design DPI to newDpi and syncs strip fonts
    ''' to the root font.
    ''' </summary>
    Public Sub ApplyToolStripDpiStartup(root As ContainerControl,
                                        newDpi As Integer)
        If root Is Nothing Then Return

        Dim designDpi As Integer = GetToolStripDesignDpi(root)
        ApplyToolStripDpiCore(root, root.Font, designDpi, newDpi, designDpi)
    End Sub

    Public Sub ApplyToolStripDpiChange(root As ContainerControl,
                                       oldDpi As Integer,
                                       newDpi As Integer)
        If root Is Nothing Then Return

        Dim designDpi As Integer = GetToolStripDesignDpi(root)
        ApplyToolStripDpiCore(root, root.Font, oldDpi, newDpi, designDpi)
    End Sub

    ''' <summary>
    ''' Each step below recomputes its values from captured baselines as baseline × newDpi /
    ''' designDpi, so the result depends only on newDpi and designDpi, not on any earlier change.
    ''' The root's layout runs once at the end, after every value is written. Status strips are
    ''' scaled with their own layout pass turned off for the same reason.
    ''' </summary>
    Private Sub ApplyToolStripDpiCore(root As Control,
                                      sourceFont As Font,
                                      oldDpi As Integer,
                                      newDpi As Integer,
                                      designDpi As Integer)
        If root Is Nothing OrElse newDpi <= 0 OrElse designDpi <= 0 Then Return

        ' Fonts are assigned to every strip first, from the root's font.
        SyncToolStripFamilyFont(root, sourceFont)

        ScaleToolStripPaddingFamily(root, newDpi, designDpi)
        ScaleMenuStripPaddingFamily(root, newDpi, designDpi)
        ScaleMenuStripItemPaddingFamily(root, newDpi, designDpi)
        ScaleToolStripImageFamily(root, newDpi, designDpi)
        ScaleToolStripItemFamily(root, newDpi, designDpi)
        ScaleFixedStatusStripFamily(root, newDpi, designDpi)
        ApplyRegisteredContextMenuStrips(root, newDpi, designDpi)
        ' The check image cache is static, so this resizes it for every menu item in the process,
        ' not only those under root.
        EnsureToolStripMenuItemCheckImageDpi(newDpi)
        root.PerformLayout()
    End Sub

    ''' <summary>
    ''' Records ImageScalingSize and Padding once per strip; later calls leave the first recorded
    ''' values in place.
    ''' </summary>
    Private Sub CaptureToolStripSize(target As ToolStrip)
        If target Is Nothing Then Return
        Dim info As T_TOOLSTRIP_SIZE = Nothing
        If toolStripSize.TryGetValue(target, info) Then Return

        info = New T_TOOLSTRIP_SIZE
        info.DesignImageScalingSize = target.ImageScalingSize
        info.DesignPadding = target.Padding
        toolStripSize.Add(target, info)
    End Sub

    ''' <summary>
    ''' Same depth-first walk used by every Family method: each ToolStrip in the tree, then each
    ''' control's children.
    ''' </summary>
    Private Sub ScaleToolStripPaddingFamily(root As Control,
                                            currentDpi As Integer,
                                            designDpi As Integer)
        For Each item As Control In root.Controls
            Dim ts As ToolStrip = TryCast(item, ToolStrip)
            If ts IsNot Nothing Then ScaleToolStripPadding(ts, currentDpi, designDpi)
            If item.HasChildren Then ScaleToolStripPaddingFamily(item, currentDpi, designDpi)
        Next
    End Sub

    Private Sub ScaleToolStripPadding(target As ToolStrip,
                                      currentDpi As Integer,
                                      designDpi As Integer)
        If target Is Nothing OrElse currentDpi <= 0 OrElse designDpi <= 0 Then Return
        ' Menu strips have their own padding baseline in menuStripPadding, and status strip
        ' padding is left as it is.
        If TypeOf target Is MenuStrip OrElse TypeOf target Is StatusStrip Then Return

        ' A strip with no captured baseline keeps its padding. Example: design padding 4 at design
        ' 192 and current 144 becomes 3.
        Dim info As T_TOOLSTRIP_SIZE = Nothing
        If toolStripSize.TryGetValue(target, info) Then
            Dim designPadding As Padding = info.DesignPadding
            target.Padding = New Padding(CInt(CDbl(designPadding.Left) * CDbl(currentDpi) / designDpi),
                                         CInt(CDbl(designPadding.Top) * CDbl(currentDpi) / designDpi),
                                         CInt(CDbl(designPadding.Right) * CDbl(currentDpi) / designDpi),
                                         CInt(CDbl(designPadding.Bottom) * CDbl(currentDpi) / designDpi))
        End If
    End Sub

    ''' <summary>
    ''' Captures only strips with AutoSize off, and only their buttons, drop-down buttons and split
    ''' buttons. ScaleToolStripItems later gives these items a fixed Size and Margin.
    ''' </summary>
    Private Sub CaptureToolStripItemSizes(target As ToolStrip)
        If target Is Nothing OrElse target.AutoSize Then Return

        For Each item As ToolStripItem In target.Items
            Dim info As T_TOOLSTRIP_ITEM_SIZE = Nothing
            If TypeOf item Is ToolStripButton OrElse
               TypeOf item Is ToolStripDropDownButton OrElse
               TypeOf item Is ToolStripSplitButton Then
                If Not toolStripItemSize.TryGetValue(item, info) Then
                    info = New T_TOOLSTRIP_ITEM_SIZE
                    info.DesignSize = item.Size
                    info.DesignMargin = item.Margin
                    toolStripItemSize.Add(item, info)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Converts the strip's current padding from its device DPI back to design DPI. Because the
    ''' conversion rounds, the exact default is stored instead whenever the current padding equals
    ''' the framework's default padding scaled to the device DPI. This avoids a pixel of drift
    ''' through the round trip.
    ''' </summary>
    Private Sub CaptureMenuStripPadding(target As MenuStrip,
                                        designDpi As Integer)
        If target Is Nothing OrElse designDpi <= 0 Then Return

        Dim info As T_MENU_STRIP_PADDING = Nothing
        If menuStripPadding.TryGetValue(target, info) Then Return

        Dim deviceDpi As Integer = GetDeviceDpi(target)
        If deviceDpi <= 0 Then deviceDpi = designDpi

        Dim devicePadding As Padding = target.Padding
        ' The argument order makes this padding × designDpi / deviceDpi. Example: 3 at device 144
        ' with design 192 gives 4.
        Dim designPadding As Padding = ScalePaddingByDpi(devicePadding, designDpi, deviceDpi)
        Dim defaultPadding As Padding

        If TryGetMenuStripDefaultPadding(target, defaultPadding) Then
            Dim scaledDefaultPadding As Padding = ScalePaddingByDpi(defaultPadding, deviceDpi, designDpi)
            ' Example: if the default were 6,2,0,2 with design 192 and device 96, it scales to
            ' 3,1,0,1; a strip showing exactly that stores 6,2,0,2.
            If devicePadding = scaledDefaultPadding Then designPadding = defaultPadding
        End If

        info = New T_MENU_STRIP_PADDING
        info.DesignPadding = designPadding
        menuStripPadding.Add(target, info)
    End Sub

    Private Sub ScaleMenuStripPaddingFamily(root As Control,
                                            currentDpi As Integer,
                                            designDpi As Integer)
        For Each item As Control In root.Controls
            Dim menu As MenuStrip = TryCast(item, MenuStrip)
            If menu IsNot Nothing Then ScaleMenuStripPadding(menu, currentDpi, designDpi)
            If item.HasChildren Then ScaleMenuStripPaddingFamily(item, currentDpi, designDpi)
        Next
    End Sub

    Private Sub ScaleMenuStripPadding(target As MenuStrip,
                                      currentDpi As Integer,
                                      designDpi As Integer)
        If target Is Nothing OrElse currentDpi <= 0 OrElse designDpi <= 0 Then Return

        Dim info As T_MENU_STRIP_PADDING = Nothing
        If menuStripPadding.TryGetValue(target, info) Then
            target.Padding = ScalePaddingByDpi(info.DesignPadding, currentDpi, designDpi)
        End If
    End Sub

    ''' <summary>
    ''' Reads MenuStrip's non-public DefaultPadding through reflection. It returns False with
    ''' Padding.Empty when the property is absent, throws, or yields something other than a Padding.
    ''' </summary>
    Private Function TryGetMenuStripDefaultPadding(target As MenuStrip,
                                                   ByRef defaultPadding As Padding) As Boolean
        defaultPadding = Padding.Empty
        If target Is Nothing Then Return False

        Dim [property] As System.Reflection.PropertyInfo =
            GetType(MenuStrip).GetProperty("DefaultPadding", System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic)
        If [property] Is Nothing Then Return False

        Try
            Dim value As Object = [property].GetValue(target, Nothing)
            If TypeOf value Is Padding Then
                defaultPadding = DirectCast(value, Padding)
                Return True
            End If
        Catch
            Return False
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Multiplies each side by currentDpi / designDpi with no lower bound, so small paddings can
    ''' round to 0. Returns the input unchanged if either DPI is not positive.
    ''' </summary>
    Private Function ScalePaddingByDpi(basePadding As Padding,
                                       currentDpi As Integer,
                                       designDpi As Integer) As Padding
        If currentDpi <= 0 OrElse designDpi <= 0 Then Return basePadding

        Return New Padding(CInt(CDbl(basePadding.Left) * CDbl(currentDpi) / designDpi),
                           CInt(CDbl(basePadding.Top) * CDbl(currentDpi) / designDpi),
                           CInt(CDbl(basePadding.Right) * CDbl(currentDpi) / designDpi),
                           CInt(CDbl(basePadding.Bottom) * CDbl(currentDpi) / designDpi))
    End Function

    ''' <summary>
    ''' Records design padding for the strip's top-level ToolStripMenuItems only; items inside their
    ''' drop-downs are not captured here. The conversion matches the strip padding's, without the
    ''' default-padding check.
    ''' </summary>
    Private Sub CaptureMenuStripItemPadding(target As MenuStrip,
                                            designDpi As Integer)
        If target Is Nothing OrElse designDpi <= 0 Then Return

        Dim deviceDpi As Integer = GetDeviceDpi(target)
        If deviceDpi <= 0 Then deviceDpi = designDpi

        For Each item As ToolStripItem In target.Items
            Dim menuItem As ToolStripMenuItem = TryCast(item, ToolStripMenuItem)
            Dim info As T_MENU_ITEM_PADDING = Nothing
            If menuItem IsNot Nothing AndAlso Not menuItemPadding.TryGetValue(menuItem, info) Then
                info = New T_MENU_ITEM_PADDING
                Dim devicePadding As Padding = menuItem.Padding
                info.DesignPadding = New Padding(CInt(CDbl(devicePadding.Left) * CDbl(designDpi) / deviceDpi),
                                                 CInt(CDbl(devicePadding.Top) * CDbl(designDpi) / deviceDpi),
                                                 CInt(CDbl(devicePadding.Right) * CDbl(designDpi) / deviceDpi),
                                                 CInt(CDbl(devicePadding.Bottom) * CDbl(designDpi) / deviceDpi))
                menuItemPadding.Add(menuItem, info)
            End If
        Next
    End Sub

    Private Sub ScaleMenuStripItemPaddingFamily(root As Control,
                                                currentDpi As Integer,
                                                designDpi As Integer)
        For Each item As Control In root.Controls
            Dim menu As MenuStrip = TryCast(item, MenuStrip)
            If menu IsNot Nothing Then ScaleMenuStripItemPadding(menu, currentDpi, designDpi)
            If item.HasChildren Then ScaleMenuStripItemPaddingFamily(item, currentDpi, designDpi)
        Next
    End Sub

    ''' <summary>
    ''' Items without a captured baseline keep their padding.
    ''' </summary>
    Private Sub ScaleMenuStripItemPadding(target As MenuStrip,
                                          currentDpi As Integer,
                                          designDpi As Integer)
        If target Is Nothing OrElse currentDpi <= 0 OrElse designDpi <= 0 Then Return

        For Each item As ToolStripItem In target.Items
            Dim menuItem As ToolStripMenuItem = TryCast(item, ToolStripMenuItem)
            Dim info As T_MENU_ITEM_PADDING = Nothing
            If menuItem IsNot Nothing AndAlso menuItemPadding.TryGetValue(menuItem, info) Then
                Dim designPadding As Padding = info.DesignPadding
                menuItem.Padding = New Padding(CInt(CDbl(designPadding.Left) * CDbl(currentDpi) / designDpi),
                                               CInt(CDbl(designPadding.Top) * CDbl(currentDpi) / designDpi),
                                               CInt(CDbl(designPadding.Right) * CDbl(currentDpi) / designDpi),
                                               CInt(CDbl(designPadding.Bottom) * CDbl(currentDpi) / designDpi))
            End If
        Next
    End Sub

    Private Sub ScaleToolStripImageFamily(root As Control,
                                          currentDpi As Integer,
                                          designDpi As Integer)
        For Each item As Control In root.Controls
            Dim ts As ToolStrip = TryCast(item, ToolStrip)
            If ts IsNot Nothing Then ScaleToolStripImage(ts, currentDpi, designDpi)
            If item.HasChildren Then ScaleToolStripImageFamily(item, currentDpi, designDpi)
        Next
    End Sub

    ''' <summary>
    ''' Sets ImageScalingSize from the captured baseline. No DPI checks are needed here, because
    ''' ScaleSizeByDpi ignores non-positive DPIs and clamps each side to at least 1.
    ''' </summary>
    Private Sub ScaleToolStripImage(target As ToolStrip,
                                    currentDpi As Integer,
                                    designDpi As Integer)
        If target Is Nothing Then Return

        Dim info As T_TOOLSTRIP_SIZE = Nothing
        If toolStripSize.TryGetValue(target, info) Then
            target.ImageScalingSize = ScaleSizeByDpi(info.DesignImageScalingSize, currentDpi, designDpi)
        End If
    End Sub

    Private Sub ScaleToolStripItemFamily(root As Control,
                                         currentDpi As Integer,
                                         designDpi As Integer)
        For Each item As Control In root.Controls
            Dim ts As ToolStrip = TryCast(item, ToolStrip)
            If ts IsNot Nothing Then ScaleToolStripItems(ts, currentDpi, designDpi)
            If item.HasChildren Then ScaleToolStripItemFamily(item, currentDpi, designDpi)
        Next
    End Sub

    ''' <summary>
    ''' Layout is suspended while sizes are written and resumed with an immediate layout. AutoSize
    ''' is turned off so the written Size is kept. Example: a 48×48 button with margin 2 at design
    ''' 192 becomes 36×36 with margin 2 at 144 (1.5 rounds to even 2).
    ''' </summary>
    Private Sub ScaleToolStripItems(target As ToolStrip,
                                    currentDpi As Integer,
                                    designDpi As Integer)
        If target Is Nothing Then Return

        target.SuspendLayout()
        For Each item As ToolStripItem In target.Items
            Dim info As T_TOOLSTRIP_ITEM_SIZE = Nothing
            If toolStripItemSize.TryGetValue(item, info) Then
                Dim newSize As Size = ScaleSizeByDpi(info.DesignSize, currentDpi, designDpi)
                item.AutoSize = False
                item.Size = newSize
                item.Margin = New Padding(CInt(CDbl(info.DesignMargin.Left) * CDbl(currentDpi) / designDpi),
                                          CInt(CDbl(info.DesignMargin.Top) * CDbl(currentDpi) / designDpi),
                                          CInt(CDbl(info.DesignMargin.Right) * CDbl(currentDpi) / designDpi),
                                          CInt(CDbl(info.DesignMargin.Bottom) * CDbl(currentDpi) / designDpi))
            End If
        Next
        target.ResumeLayout(True)
    End Sub

    Private Sub ScaleFixedStatusStripFamily(root As Control,
                                            currentDpi As Integer,
                                            designDpi As Integer)
        For Each item As Control In root.Controls
            Dim sts As StatusStrip = TryCast(item, StatusStrip)
            If sts IsNot Nothing Then ScaleFixedStatusStripItems(sts, currentDpi, designDpi, False)
            If item.HasChildren Then ScaleFixedStatusStripFamily(item, currentDpi, designDpi)
        Next
    End Sub

    ''' <summary>
    ''' Records the current width of each status label that is neither AutoSize nor Spring. Those
    ''' two kinds size themselves and are skipped both here and when scaling.
    ''' </summary>
    Public Sub CaptureFixedStatusStripItemSizes(target As StatusStrip)
        If target Is Nothing Then Return

        For Each item As ToolStripItem In target.Items
            Dim label As ToolStripStatusLabel = TryCast(item, ToolStripStatusLabel)
            Dim info As T_FIXED_STATUS_SIZE = Nothing
            If label IsNot Nothing AndAlso Not label.AutoSize AndAlso Not label.Spring AndAlso
               Not fixedStatusSize.TryGetValue(label, info) Then
                info = New T_FIXED_STATUS_SIZE
                info.DesignWidth = label.Width
                fixedStatusSize.Add(label, info)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Example: a 200-pixel label at design 192 becomes 150 at 144. A qualifying label that was
    ''' never captured is skipped. performLayout lets callers that lay out the whole form afterwards
    ''' skip this strip's own pass.
    ''' </summary>
    Public Sub ScaleFixedStatusStripItems(target As StatusStrip,
                                          currentDpi As Integer,
                                          Optional designDpi As Integer = DESIGN_DPI_192,
                                          Optional performLayout As Boolean = True)
        If target Is Nothing OrElse currentDpi <= 0 OrElse designDpi <= 0 Then Return

        For Each item As ToolStripItem In target.Items
            Dim label As ToolStripStatusLabel = TryCast(item, ToolStripStatusLabel)
            Dim info As T_FIXED_STATUS_SIZE = Nothing
            If label IsNot Nothing AndAlso Not label.AutoSize AndAlso Not label.Spring Then
                If Not fixedStatusSize.TryGetValue(label, info) Then
                    CM.DebOut($"[DPI][STS][SCL][ERR][Name:{label.Name}][Base:NotCaptured]", CM.LVL_ERR)
                    Continue For
                End If

                Dim newWidth As Integer = Math.Max(1, CInt(CDbl(info.DesignWidth) * CDbl(currentDpi) / designDpi))
                label.Width = newWidth
            End If
        Next

        If performLayout Then target.PerformLayout()
    End Sub

    ''' <summary>
    ''' Converts each direct menu item's current padding from currentDpi to designDpi (padding ×
    ''' designDpi / currentDpi) and stores it once. Nested drop-down items are not visited.
    ''' </summary>
    Private Sub CaptureContextMenuItemPadding(target As ContextMenuStrip,
                                              designDpi As Integer,
                                              currentDpi As Integer)
        If target Is Nothing OrElse
           designDpi <= 0 OrElse
           currentDpi <= 0 Then
            Return
        End If

        For Each item As ToolStripItem In target.Items
            Dim menuItem As ToolStripMenuItem = TryCast(item, ToolStripMenuItem)
            Dim info As T_MENU_ITEM_PADDING = Nothing
            If menuItem IsNot Nothing AndAlso
               Not menuItemPadding.TryGetValue(menuItem, info) Then
                info = New T_MENU_ITEM_PADDING
                info.DesignPadding = New Padding(CInt(CDbl(menuItem.Padding.Left) * CDbl(designDpi) / currentDpi),
                                                 CInt(CDbl(menuItem.Padding.Top) * CDbl(designDpi) / currentDpi),
                                                 CInt(CDbl(menuItem.Padding.Right) * CDbl(designDpi) / currentDpi),
                                                 CInt(CDbl(menuItem.Padding.Bottom) * CDbl(designDpi) / currentDpi))
                menuItemPadding.Add(menuItem, info)
            End If
        Next
    End Sub

    Private Sub ScaleContextMenuItemPadding(target As ContextMenuStrip,
                                            currentDpi As Integer,
                                            designDpi As Integer)
        If target Is Nothing OrElse
           currentDpi <= 0 OrElse
           designDpi <= 0 Then
            Return
        End If

        For Each item As ToolStripItem In target.Items
            Dim menuItem As ToolStripMenuItem = TryCast(item, ToolStripMenuItem)
            Dim info As T_MENU_ITEM_PADDING = Nothing
            If menuItem IsNot Nothing AndAlso
               menuItemPadding.TryGetValue(menuItem, info) Then
                menuItem.Padding = ScalePaddingByDpi(info.DesignPadding, currentDpi, designDpi)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Only a ContainerControl root with a stored context has registered menus. Disposed menus and
    ''' menus without state are skipped but stay in the list.
    ''' </summary>
    Private Sub ApplyRegisteredContextMenuStrips(root As Control,
                                                 newDpi As Integer,
                                                 designDpi As Integer)
        Dim container As ContainerControl = TryCast(root, ContainerControl)
        Dim ctx As T_TOOLSTRIP_DPI_CONTEXT = Nothing

        If container IsNot Nothing AndAlso
           toolStripDpiContext.TryGetValue(container, ctx) Then
            For Each target As ContextMenuStrip In ctx.ContextMenus
                Dim state As T_CONTEXT_MENU_DPI_STATE = Nothing
                If target IsNot Nothing AndAlso
                   Not target.IsDisposed AndAlso
                   contextMenuDpiState.TryGetValue(target, state) Then
                    ApplyContextMenuStripDpi(target, state, newDpi, designDpi)
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Moves a registered menu from its AppliedDpi to newDpi: first image size and check image,
    ''' then the framework constants via reflection, then font and padding. If the reflection
    ''' rescale fails, it returns before font, padding and AppliedDpi change, so the next call tries
    ''' again from the same AppliedDpi.
    ''' </summary>
    Private Sub ApplyContextMenuStripDpi(target As ContextMenuStrip,
                                         state As T_CONTEXT_MENU_DPI_STATE,
                                         newDpi As Integer,
                                         designDpi As Integer)
        If target Is Nothing OrElse
           state Is Nothing OrElse
           newDpi <= 0 OrElse
           designDpi <= 0 OrElse
           state.StartupDpi <= 0 Then
            Return
        End If

        CM.DebOut($"[DPI][CMS][APL][IN ][Name:{target.Name}][Dev:{GetDeviceDpi(target)}][Design:{designDpi}][Startup:{state.StartupDpi}][Applied:{state.AppliedDpi}][Img:{target.ImageScalingSize.Width}x{target.ImageScalingSize.Height}]", CM.LVL_DEBUG)

        ScaleToolStripImage(target, newDpi, designDpi)
        EnsureToolStripMenuItemCheckImageDpi(newDpi)
        If state.AppliedDpi > 0 AndAlso
           state.AppliedDpi <> newDpi AndAlso
           Not RescaleToolStrip(target, state.AppliedDpi, newDpi) Then
            Return
        End If

        ' Font size is relative to StartupDpi, not the design DPI. Example: a 9-point root font
        ' captured at 96 becomes 13.5 at 144.
        Dim scaledFontSize As Single = CSng(CDbl(state.BaseFontSize) * CDbl(newDpi) / state.StartupDpi)
        ' A new font is built only when the size differs by more than 0.01 or the name, style or
        ' unit changed, so repeated applies at one DPI create no fonts.
        If Math.Abs(target.Font.Size - scaledFontSize) > 0.01F OrElse
           target.Font.Name <> state.BaseFontName OrElse
           target.Font.Style <> state.BaseFontStyle OrElse
           target.Font.Unit <> state.BaseFontUnit Then
            Dim scaledFont As New Font(state.BaseFontName,
                                       scaledFontSize,
                                       state.BaseFontStyle,
                                       state.BaseFontUnit,
                                       state.BaseFontCharSet)
            ' Only fonts created here are disposed, and only after the menu holds the new one. The
            ' root's font is never disposed because AppliedFont starts empty.
            Dim oldFont As Font = state.AppliedFont

            target.Font = scaledFont
            state.AppliedFont = scaledFont
            If oldFont IsNot Nothing Then oldFont.Dispose()
        End If

        ScaleContextMenuItemPadding(target, newDpi, designDpi)
        state.AppliedDpi = newDpi
        ' Re-hooks drop-down items in case items were added since registration.
        AttachToolStripDropDownDpiSync(target)
        target.PerformLayout()

        CM.DebOut($"[DPI][CMS][APL][OUT][Name:{target.Name}][Dev:{GetDeviceDpi(target)}][Applied:{state.AppliedDpi}][Img:{target.ImageScalingSize.Width}x{target.ImageScalingSize.Height}][Client:{target.ClientSize.Width}x{target.ClientSize.Height}]", CM.LVL_DEBUG)
    End Sub

    ''' <summary>
    ''' Uses the device DPI of the root, not of the menu, so the menu matches the window it belongs
    ''' to. The renderer hook and check image are refreshed on every open, even when no rescale
    ''' follows, so a renderer assigned after registration also gets the handler.
    ''' </summary>
    Private Sub ContextMenuStrip_Opening_DpiSync(sender As Object,
                                                  e As System.ComponentModel.CancelEventArgs)
        Dim target As ContextMenuStrip = TryCast(sender, ContextMenuStrip)
        Dim state As T_CONTEXT_MENU_DPI_STATE = Nothing

        If target Is Nothing OrElse
           Not contextMenuDpiState.TryGetValue(target, state) Then
            Return
        End If

        Dim root As ContainerControl = state.Root
        ' A missing or disposed root leaves the menu as it is.
        If root Is Nothing OrElse root.IsDisposed Then Return

        Dim newDpi As Integer = GetDeviceDpi(root)
        AttachContextMenuRendererDpi(target)
        EnsureToolStripMenuItemCheckImageDpi(newDpi)
        If state.AppliedDpi = newDpi Then Return
        ApplyContextMenuStripDpi(target, state, newDpi, GetToolStripDesignDpi(root))
    End Sub

    ''' <summary>
    ''' Adds the image-margin handler once per renderer instance. A renderer shared by several
    ''' strips is hooked only once, and the handler filters by strip.
    ''' </summary>
    Private Sub AttachContextMenuRendererDpi(target As ContextMenuStrip)
        If target Is Nothing Then Return

        Dim renderer As ToolStripRenderer = target.Renderer
        Dim attached As Object = Nothing
        If renderer Is Nothing OrElse contextMenuRendererDpiAttached.TryGetValue(renderer, attached) Then Return

        AddHandler renderer.RenderImageMargin, AddressOf ToolStripRenderer_RenderImageMargin_Dpi
        contextMenuRendererDpiAttached.Add(renderer, New Object())
    End Sub

    ''' <summary>
    ''' Runs for any strip that uses a hooked renderer, but only registered context menus are
    ''' repainted.
    ''' </summary>
    Private Sub ToolStripRenderer_RenderImageMargin_Dpi(sender As Object,
                                                        e As ToolStripRenderEventArgs)
        Dim target As ContextMenuStrip = TryCast(e.ToolStrip, ContextMenuStrip)
        Dim state As T_CONTEXT_MENU_DPI_STATE = Nothing

        If target Is Nothing OrElse Not contextMenuDpiState.TryGetValue(target, state) Then Return
        RenderContextMenuImageMarginDpi(sender, e, target, state)
    End Sub

    ''' <summary>
    ''' Repaints the image margin only when the menu's applied DPI differs from its own device DPI.
    ''' It also requires a ToolStripProfessionalRenderer, whose colour table supplies the gradient
    ''' colours.
    ''' </summary>
    Private Sub RenderContextMenuImageMarginDpi(sender As Object,
                                                e As ToolStripRenderEventArgs,
                                                target As ContextMenuStrip,
                                                state As T_CONTEXT_MENU_DPI_STATE)
        If target Is Nothing OrElse state Is Nothing OrElse
           state.AppliedDpi <= 0 OrElse
           state.AppliedDpi = GetDeviceDpi(target) Then
            Return
        End If

        Dim professionalRenderer As ToolStripProfessionalRenderer = TryCast(sender, ToolStripProfessionalRenderer)
        If professionalRenderer Is Nothing Then Return

        ' Insets the area by 2 pixels at top and bottom; a margin 4 pixels high or less is left
        ' unpainted.
        Dim bounds As Rectangle = e.AffectedBounds
        bounds.Y += 2
        bounds.Height -= 4
        If bounds.Width <= 0 OrElse bounds.Height <= 0 Then Return

        ' The band width follows the applied DPI: 12 at 96 and 24 at 192.
        Dim scaledGradientWidth As Integer = ScaleWidthByDpi(TOOLSTRIP_IMAGE_MARGIN_GRADIENT_WIDTH_96,
                                                             state.AppliedDpi,
                                                             DEFAULT_CURRENT_AUTOSCALE_DPI)
        Dim beginColor As Color = professionalRenderer.ColorTable.ImageMarginGradientBegin
        Dim middleColor As Color = professionalRenderer.ColorTable.ImageMarginGradientMiddle
        Dim endColor As Color = professionalRenderer.ColorTable.ImageMarginGradientEnd
        ' When two bands would not fit, one begin-to-end gradient fills the whole margin (for
        ' example, bands of 24 in a 40-wide margin). Otherwise the middle colour fills the margin,
        ' and begin-to-middle and middle-to-end bands are drawn at the left and right edges.
        If scaledGradientWidth * 2 > bounds.Width Then
            Using brush As New Drawing2D.LinearGradientBrush(bounds, beginColor, endColor, Drawing2D.LinearGradientMode.Horizontal)
                e.Graphics.FillRectangle(brush, bounds)
            End Using
        Else
            Using brush As New SolidBrush(middleColor)
                e.Graphics.FillRectangle(brush, bounds)
            End Using

            Dim beginGradientArea As New Rectangle(bounds.X, bounds.Y, scaledGradientWidth, bounds.Height)
            Dim endGradientArea As New Rectangle(bounds.Right - scaledGradientWidth, bounds.Y, scaledGradientWidth, bounds.Height)
            Using brush As New Drawing2D.LinearGradientBrush(beginGradientArea, beginColor, middleColor, Drawing2D.LinearGradientMode.Horizontal)
                e.Graphics.FillRectangle(brush, beginGradientArea)
            End Using

            Using brush As New Drawing2D.LinearGradientBrush(endGradientArea, middleColor, endColor, Drawing2D.LinearGradientMode.Horizontal)
                e.Graphics.FillRectangle(brush, endGradientArea)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Assigns sourceFont to every ToolStrip at any depth under root; other controls keep their
    ''' fonts.
    ''' </summary>
    Public Sub SyncToolStripFamilyFont(root As Control,
                                       sourceFont As Font)
        If root Is Nothing OrElse sourceFont Is Nothing Then Return

        For Each item As Control In root.Controls
            Dim ts As ToolStrip = TryCast(item, ToolStrip)
            If ts IsNot Nothing Then ts.Font = sourceFont
            If item.HasChildren Then SyncToolStripFamilyFont(item, sourceFont)
        Next
    End Sub

    ''' <summary>
    ''' Resolution order: a registered context menu's AppliedDpi, then a tracked drop-down's
    ''' AppliedDpi, then the strip's device DPI. A ContextMenuStrip is also a ToolStripDropDown, so
    ''' the context-menu check must come first to take precedence.
    ''' </summary>
    Private Function GetToolStripAppliedDpi(target As ToolStrip) As Integer
        If target Is Nothing Then Return 0

        Dim contextMenu As ContextMenuStrip = TryCast(target, ContextMenuStrip)
        Dim contextState As T_CONTEXT_MENU_DPI_STATE = Nothing
        If contextMenu IsNot Nothing AndAlso
           contextMenuDpiState.TryGetValue(contextMenu, contextState) AndAlso
           contextState.AppliedDpi > 0 Then
            Return contextState.AppliedDpi
        End If

        Dim dropDown As ToolStripDropDown = TryCast(target, ToolStripDropDown)
        Dim dropDownState As T_DROPDOWN_DPI_STATE = Nothing
        If dropDown IsNot Nothing AndAlso
           dropDownDpiState.TryGetValue(dropDown, dropDownState) AndAlso
           dropDownState.AppliedDpi > 0 Then
            Return dropDownState.AppliedDpi
        End If

        Return GetDeviceDpi(target)
    End Function

    Private Sub RescaleToolStripFamily(root As Control,
                                       oldDpi As Integer,
                                       newDpi As Integer)
        If root Is Nothing Then Return

        For Each item As Control In root.Controls
            Dim ts As ToolStrip = TryCast(item, ToolStrip)
            If ts IsNot Nothing Then RescaleToolStrip(ts, oldDpi, newDpi)
            If item.HasChildren Then RescaleToolStripFamily(item, oldDpi, newDpi)
        Next
    End Sub

    ''' <summary>
    ''' Calls ToolStrip's non-public RescaleConstantsForDpi(oldDpi, newDpi) by reflection, then lays
    ''' the strip out. It returns True when there is nothing to do (non-positive or equal DPIs) or
    ''' the call succeeds. It returns False for a null strip, a method it cannot find, or any
    ''' exception, so callers can keep their recorded DPI unchanged on failure.
    ''' </summary>
    Private Function RescaleToolStrip(target As ToolStrip,
                                      oldDpi As Integer,
                                      newDpi As Integer) As Boolean
        If target Is Nothing Then Return False
        If oldDpi <= 0 OrElse newDpi <= 0 OrElse oldDpi = newDpi Then Return True

        Dim rescaleMethod As System.Reflection.MethodInfo = GetType(ToolStrip).GetMethod("RescaleConstantsForDpi",
            System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic,
            Nothing,
            {GetType(Integer), GetType(Integer)},
            Nothing)
        If rescaleMethod Is Nothing Then
            CM.DebOut($"[DPI][TS][RSC][ERR][Name:{target.Name}][Method:NotFound]", CM.LVL_ERR)
            Return False
        End If

        Try
            rescaleMethod.Invoke(target, New Object() {oldDpi, newDpi})
            target.PerformLayout()
            CM.DebOut($"[DPI][TS][RSC][Name:{target.Name}][Old:{oldDpi}][New:{newDpi}]", CM.LVL_DEBUG)
            Return True
        Catch ex As Exception
            CM.DebOut($"[DPI][TS][RSC][ERR][Name:{target.Name}][{ex.GetType().Name}:{ex.Message}]", CM.LVL_ERR)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Compares ToolStripMenuItem's static cached check and indeterminate images against 16×16
    ''' scaled to newDpi (24×24 at 144). A cached image of another size is disposed and its field
    ''' set to Nothing. The fields are shared by all menu items, so the last DPI applied decides.
    ''' Returns whether anything was cleared; fields that cannot be found are ignored.
    ''' </summary>
    Private Function EnsureToolStripMenuItemCheckImageDpi(newDpi As Integer) As Boolean
        If newDpi <= 0 Then Return False

        Dim scaledCheckImageSize As Size = ScaleSizeByDpi(New Size(16, 16), newDpi, DEFAULT_CURRENT_AUTOSCALE_DPI)
        Dim imageChanged As Boolean = False
        Dim checkedImageField As System.Reflection.FieldInfo = GetType(ToolStripMenuItem).GetField("checkedImage",
            System.Reflection.BindingFlags.Static Or System.Reflection.BindingFlags.NonPublic)
        Dim indeterminateCheckedImageField As System.Reflection.FieldInfo = GetType(ToolStripMenuItem).GetField("indeterminateCheckedImage",
            System.Reflection.BindingFlags.Static Or System.Reflection.BindingFlags.NonPublic)
        If checkedImageField IsNot Nothing Then
            Dim checkedImage As Image = TryCast(checkedImageField.GetValue(Nothing), Image)
            If checkedImage IsNot Nothing AndAlso checkedImage.Size <> scaledCheckImageSize Then
                checkedImage.Dispose()
                checkedImageField.SetValue(Nothing, Nothing)
                imageChanged = True
            End If
        End If

        If indeterminateCheckedImageField IsNot Nothing Then
            Dim indeterminateCheckedImage As Image = TryCast(indeterminateCheckedImageField.GetValue(Nothing), Image)
            If indeterminateCheckedImage IsNot Nothing AndAlso indeterminateCheckedImage.Size <> scaledCheckImageSize Then
                indeterminateCheckedImage.Dispose()
                indeterminateCheckedImageField.SetValue(Nothing, Nothing)
                imageChanged = True
            End If
        End If

        Return imageChanged
    End Function

    ''' <summary>
    ''' Lays out each ToolStrip depth-first and then the root itself, without changing any size.
    ''' </summary>
    Public Sub RefreshToolStripLayout(root As Control)
        If root Is Nothing Then Return

        For Each item As Control In root.Controls
            Dim ts As ToolStrip = TryCast(item, ToolStrip)
            If ts IsNot Nothing Then ts.PerformLayout()
            If item.HasChildren Then RefreshToolStripLayout(item)
        Next
        root.PerformLayout()
    End Sub

    ''' <summary>
    ''' Hooks DropDownOpening on the strip's direct drop-down items; deeper levels are hooked by the
    ''' handler as each drop-down opens. Removing before adding keeps one subscription per item.
    ''' </summary>
    Public Sub AttachToolStripDropDownDpiSync(target As ToolStrip)
        If target Is Nothing Then Return

        For Each item As ToolStripItem In target.Items
            Dim dropDownItem As ToolStripDropDownItem = TryCast(item, ToolStripDropDownItem)
            If dropDownItem IsNot Nothing Then
                RemoveHandler dropDownItem.DropDownOpening, AddressOf ToolStripDropDownOpening_DpiSync
                AddHandler dropDownItem.DropDownOpening, AddressOf ToolStripDropDownOpening_DpiSync
            End If
        Next
    End Sub

    ''' <summary>
    ''' Brings a drop-down to the DPI its owner strip was last applied at, so a submenu matches its
    ''' parent. On first open the drop-down's starting DPI is the owner's applied DPI when the owner
    ''' is itself a drop-down, and otherwise the form's design DPI. Example: under a menu strip on a
    ''' 144-DPI monitor with design 192, the first open rescales 192→144 and records 144.
    ''' </summary>
    Private Sub ToolStripDropDownOpening_DpiSync(sender As Object,
                                                 e As EventArgs)
        Dim dropDownItem As ToolStripDropDownItem = TryCast(sender, ToolStripDropDownItem)
        If dropDownItem Is Nothing Then Return

        Dim dropDown As ToolStripDropDown = dropDownItem.DropDown
        Dim owner As ToolStrip = dropDownItem.Owner
        If owner Is Nothing Then Return

        Dim state As T_DROPDOWN_DPI_STATE = Nothing
        Dim newDpi As Integer = GetDeviceDpi(dropDown)
        ' The owner's applied DPI is the target for this drop-down.
        Dim oldDpi As Integer = GetToolStripAppliedDpi(owner)
        Dim base As Integer

        If dropDownDpiState.TryGetValue(dropDown, state) Then
            base = state.AppliedDpi
        Else
            If TypeOf owner Is ToolStripDropDown Then
                base = GetToolStripAppliedDpi(owner)
            Else
                base = GetToolStripDesignDpi(owner.FindForm())
                If base <= 0 Then base = newDpi
            End If

            state = New T_DROPDOWN_DPI_STATE
            state.AppliedDpi = base
            dropDownDpiState.Add(dropDown, state)
        End If

        ' The check image follows the owner's DPI, like the drop-down itself.
        EnsureToolStripMenuItemCheckImageDpi(oldDpi)
        ' AppliedDpi is updated only after a successful rescale, so a failure is retried on the
        ' next open.
        If base > 0 AndAlso oldDpi > 0 AndAlso base <> oldDpi AndAlso RescaleToolStrip(dropDown, base, oldDpi) Then
            state.AppliedDpi = oldDpi
        End If
        ' Hooks this drop-down's own items so nested submenus are synced when they open.
        AttachToolStripDropDownDpiSync(dropDown)
    End Sub

    ''' <summary>
    ''' Returns the form's device DPI, the same value as GetDeviceDpi.
    ''' </summary>
    Public Function GetDPI(frm As Form) As Integer
        Dim dpi As Integer = GetDeviceDpi(frm)

        CM.DebOut($"[DPI][Name:{frm.Name}][DPI:{dpi}]", CM.LVL_DEBUG)
        Return dpi
    End Function

    ''' <summary>
    ''' Design width of a fixed-width status label.
    ''' </summary>
    Private Class T_FIXED_STATUS_SIZE
        Public DesignWidth As Integer
    End Class

    ''' <summary>
    ''' Design size and margin of a fixed-size button captured from a non-AutoSize strip.
    ''' </summary>
    Private Class T_TOOLSTRIP_ITEM_SIZE
        Public DesignSize As Size
        Public DesignMargin As Padding
    End Class

    ''' <summary>
    ''' Design ImageScalingSize and Padding of a tool strip.
    ''' </summary>
    Private Class T_TOOLSTRIP_SIZE
        Public DesignImageScalingSize As Size
        Public DesignPadding As Padding
    End Class

    ''' <summary>
    ''' Design padding of a menu item, used for both menu strip items and context menu items.
    ''' </summary>
    Private Class T_MENU_ITEM_PADDING
        Public DesignPadding As Padding
    End Class

    ''' <summary>
    ''' Design padding of a menu strip itself.
    ''' </summary>
    Private Class T_MENU_STRIP_PADDING
        Public DesignPadding As Padding
    End Class

    ''' <summary>
    ''' Design DPI of a root and the context menus registered to it.
    ''' </summary>
    Private Class T_TOOLSTRIP_DPI_CONTEXT
        Public DesignDpi As Integer
        Public ContextMenus As New List(Of ContextMenuStrip)
    End Class

    ''' <summary>
    ''' Per-context-menu state: the owning root, the last applied DPI, the root's device DPI and
    ''' font at registration, and the last font this module created for the menu.
    ''' </summary>
    Private Class T_CONTEXT_MENU_DPI_STATE
        Public Root As ContainerControl
        Public AppliedDpi As Integer
        Public StartupDpi As Integer
        Public BaseFontName As String
        Public BaseFontSize As Single
        Public BaseFontStyle As FontStyle
        Public BaseFontUnit As GraphicsUnit
        Public BaseFontCharSet As Byte
        Public AppliedFont As Font
    End Class

    ''' <summary>
    ''' Last DPI a drop-down was rescaled to.
    ''' </summary>
    Private Class T_DROPDOWN_DPI_STATE
        Public AppliedDpi As Integer
    End Class

    ''' <summary>
    ''' Design and current DPI pair returned by GetAutoScaleDpi.
    ''' </summary>
    Public Structure T_DPI_INFO
        Public DesignDpi As Integer
        Public CurrentDpi As Integer
    End Structure
End Module
