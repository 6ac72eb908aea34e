' Shows a borderless, non-activating magnifier window that enlarges the screen pixels around the
' mouse cursor while the cursor is inside a target control. SetContext supplies the owner form,
' target control and corner, and RefreshLayout sizes the window for the owner's DPI, records the
' target's screen rectangle and places the window in a corner of it. StartUpdate excludes the
' window from screen capture, takes a first frame and starts a timer. Each tick copies a small
' screen region into frameImage when the cursor has moved, and OnPaint scales that bitmap up
' around the client center with a cross and border on top. A capture failure during ticks or
' forced updates, or an affinity failure on Shown, stops the timer, hides the window and is
' reported once through MouseZoomTool.
Option Strict On
Option Explicit On

Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Friend NotInheritable Class MouseZoomForm
    Inherits Form

    ''' <summary>
    ''' WDA_EXCLUDEFROMCAPTURE keeps this window out of screen captures, so CopyFromScreen in
    ''' CaptureFrame reads what lies beneath the magnifier rather than the magnifier itself.
    ''' </summary>
    Private Const WDA_EXCLUDEFROMCAPTURE As UInteger = &H11UI
    Private Const WS_EX_TOOLWINDOW As Integer = &H80
    Private Const WS_EX_NOACTIVATE As Integer = &H8000000
    Private Const WM_MOUSEACTIVATE As Integer = &H21
    Private Const WM_NCHITTEST As Integer = &H84
    Private Const MA_NOACTIVATE As Integer = &H3
    Private Const HTTRANSPARENT As Integer = -1
    ''' <summary>
    ''' Raster operation for PatBlt that inverts the destination pixels, used to draw the inverted
    ''' cross.
    ''' </summary>
    Private Const DSTINVERT As UInteger = &H550009UI

    ''' <summary>
    ''' SetLastError:=True lets ApplyCaptureExclusion read this call's error code with
    ''' Marshal.GetLastWin32Error.
    ''' </summary>
    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function SetWindowDisplayAffinity(ByVal hWnd As IntPtr, ByVal dwAffinity As UInteger) As Boolean
    End Function

    <DllImport("gdi32.dll", SetLastError:=True)>
    Private Shared Function PatBlt(ByVal hdc As IntPtr, ByVal xx As Integer, ByVal yy As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal rop As UInteger) As Boolean
    End Function

    ''' <summary>
    ''' A Windows Forms timer ticks on the UI thread, so cursor reads, captures and Invalidate all
    ''' run on the form's own thread.
    ''' </summary>
    Private ReadOnly timUpdate As Timer
    ''' <summary>
    ''' Unscaled capture with one bitmap pixel per screen pixel, reused across ticks while its size
    ''' stays the same and disposed by this form.
    ''' </summary>
    Private frameImage As Bitmap
    ''' <summary>
    ''' Factor from screen pixels to client pixels; SetScale keeps it at 1 or more.
    ''' </summary>
    Private zoomScale As Integer
    Private ownerForm As Form
    Private targetControl As Control
    ''' <summary>
    ''' Screen rectangle of the target's client area, recomputed only in RefreshLayout; captures are
    ''' clipped to it and skipped while the cursor is outside it.
    ''' </summary>
    Private targetArea As Rectangle
    Private zoomPosition As MouseZoomPosition
    Private invertCross As Boolean
    Private cursorOffsetX As Integer
    Private cursorOffsetY As Integer
    Private captureExclusionReady As Boolean
    ''' <summary>
    ''' Latch that lets NotifyRuntimeFailure report only once until StartUpdate clears it.
    ''' </summary>
    Private failurePending As Boolean
    Private lastErrorText As String
    ''' <summary>
    ''' Index inside frameImage of the pixel under the capture point, written by CaptureFrame and
    ''' read by OnPaint to center that pixel.
    ''' </summary>
    Private frameCursorX As Integer
    Private frameCursorY As Integer
    ''' <summary>
    ''' Raw cursor position at the last check; clearing lastCursorValid makes the next tick capture
    ''' even if the cursor has not moved.
    ''' </summary>
    Private lastCursorPosition As Point
    Private lastCursorValid As Boolean
    Private zoomMargin As Integer
    Private zoomBorderWidth As Single

    Public Sub New()
        AutoScaleMode = AutoScaleMode.None
        FormBorderStyle = FormBorderStyle.None
        ShowInTaskbar = False
        StartPosition = FormStartPosition.Manual
        DoubleBuffered = True
        ' Starting size, margin and border width; ApplyDpiLayout replaces them for the owner's
        ' DPI.
        ClientSize = New Size(320, 320)
        BackColor = Color.FromArgb(255, 0, 0, 0)
        Text = "Mouse Zoom"
        zoomScale = 4
        zoomPosition = MouseZoomPosition.TopRight
        invertCross = False
        cursorOffsetX = 0
        cursorOffsetY = 0
        zoomMargin = 8
        zoomBorderWidth = 2.0F

        timUpdate = New Timer()
        ' A 16 ms interval gives roughly 60 ticks a second; an idle tick costs only a cursor read.
        timUpdate.Interval = 16
        AddHandler timUpdate.Tick, AddressOf timUpdate_Tick
    End Sub

    Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            ' The tool-window style keeps the window out of the taskbar and Alt+Tab list;
            ' no-activate, together with ShowWithoutActivation, keeps focus on the owner when the
            ' window is shown or clicked.
            cp.ExStyle = cp.ExStyle Or WS_EX_TOOLWINDOW Or WS_EX_NOACTIVATE
            Return cp
        End Get
    End Property

    Protected Overrides Sub OnHandleCreated(ByVal e As EventArgs)
        MyBase.OnHandleCreated(e)
        ' Handle creation is the earliest point SetWindowDisplayAffinity can succeed; the result
        ' is cached so PrepareCaptureExclusion does not call it again after success.
        captureExclusionReady = ApplyCaptureExclusion()
    End Sub

    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        MyBase.OnShown(e)
        ' No caller receives a return value here, so a failure is reported and the window hidden.
        If Not PrepareCaptureExclusion() Then
            NotifyRuntimeFailure(lastErrorText)
        End If
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        If frameImage IsNot Nothing Then
            ' The cursor pixel's center is placed at the client center. Example: width 320, scale
            ' 4, frameCursorX 40 gives drawX = 160 - 40.5 * 4 = -2, and the 81-pixel frame is
            ' drawn 324 wide, covering -2 to 322.
            Dim drawX As Single = (ClientSize.Width / 2.0F) - (((CSng(frameCursorX)) + 0.5F) * zoomScale)
            Dim drawY As Single = (ClientSize.Height / 2.0F) - (((CSng(frameCursorY)) + 0.5F) * zoomScale)
            Dim drawW As Single = CSng(frameImage.Width * zoomScale)
            Dim drawH As Single = CSng(frameImage.Height * zoomScale)
            ' Nearest-neighbor keeps each screen pixel a sharp block; Half pixel offset stops the
            ' blocks shifting by half a source pixel.
            e.Graphics.InterpolationMode = InterpolationMode.NearestNeighbor
            e.Graphics.PixelOffsetMode = PixelOffsetMode.Half
            e.Graphics.DrawImage(frameImage, New RectangleF(drawX, drawY, drawW, drawH), New RectangleF(0.0F, 0.0F, CSng(frameImage.Width), CSng(frameImage.Height)), GraphicsUnit.Pixel)
        End If
        ' Overlays are drawn after the image so they stay on top of it.
        DrawCenterCross(e.Graphics)
        DrawPanelBorder(e.Graphics)
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        ' Answering MA_NOACTIVATE means a click never activates the magnifier.
        If m.Msg = WM_MOUSEACTIVATE Then
            m.Result = CType(MA_NOACTIVATE, IntPtr)
            Return
        End If
        If m.Msg = WM_NCHITTEST Then
            ' HTTRANSPARENT passes mouse hit-testing to the window beneath in the same thread, so
            ' the magnifier sitting over the target does not block it.
            m.Result = CType(HTTRANSPARENT, IntPtr)
            Return
        End If
        MyBase.WndProc(m)
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            ' The timer is stopped and unhooked before the bitmap is released so no tick runs
            ' against disposed state.
            timUpdate.Stop()
            RemoveHandler timUpdate.Tick, AddressOf timUpdate_Tick
            timUpdate.Dispose()
            If frameImage IsNot Nothing Then
                frameImage.Dispose()
                frameImage = Nothing
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    Public ReadOnly Property LastErrorMessage As String
        Get
            Return lastErrorText
        End Get
    End Property

    ''' <summary>
    ''' Returns True once the window is excluded from capture; otherwise lastErrorText holds the
    ''' reason.
    ''' </summary>
    Public Function PrepareCaptureExclusion() As Boolean
        If Me.IsDisposed Then
            lastErrorText = "[ERR][MZ][WDA][Form disposed.]"
            Return False
        End If
        If Not Me.IsHandleCreated Then
            ' Reading Handle creates it, which runs OnHandleCreated and may already set
            ' captureExclusionReady.
            Dim h As IntPtr = Me.Handle
        End If
        If captureExclusionReady Then Return True
        captureExclusionReady = ApplyCaptureExclusion()
        Return captureExclusionReady
    End Function

    ''' <summary>
    ''' Order matters: exclusion first so the first capture cannot include this window, then layout
    ''' so size and targetArea are current, then a forced capture, then the timer.
    ''' </summary>
    Public Function StartUpdate() As Boolean
        If Not PrepareCaptureExclusion() Then Return False
        RefreshLayout()
        ' Re-arms failure reporting for this run.
        failurePending = False
        lastCursorValid = False
        ' A failed first capture returns False without starting the timer and without reporting
        ' through MouseZoomTool.
        If Not UpdateZoomImage(True) Then Return False
        If Not timUpdate.Enabled Then
            timUpdate.Start()
        End If
        Return True
    End Function

    Public Sub StopUpdate()
        timUpdate.Stop()
    End Sub

    Public Sub ForceUpdate()
        ' Captures only when the window is showing or the timer is running.
        If Me.Visible OrElse timUpdate.Enabled Then
            If Not UpdateZoomImage(True) Then
                NotifyRuntimeFailure(lastErrorText)
            End If
        End If
    End Sub

    Public Sub SetScale(ByVal scale As Integer)
        ' Zero or negative becomes 1, keeping the divisor in CaptureFrame positive.
        zoomScale = Math.Max(1, scale)
        lastCursorValid = False
        If Me.Visible OrElse timUpdate.Enabled Then
            If Not UpdateZoomImage(True) Then
                NotifyRuntimeFailure(lastErrorText)
            End If
        End If
    End Sub

    Public Sub SetInvertCross(ByVal invert As Boolean)
        invertCross = invert
        ' The cross is drawn at paint time, so a repaint is enough and no new capture is needed.
        Invalidate()
    End Sub

    Public Sub SetCursorOffset(ByVal offsetX As Integer, ByVal offsetY As Integer)
        cursorOffsetX = offsetX
        cursorOffsetY = offsetY
        ' The offset changes the sampled point, so the unchanged-cursor shortcut must not skip the
        ' next capture.
        lastCursorValid = False
        If Me.Visible OrElse timUpdate.Enabled Then
            If Not UpdateZoomImage(True) Then
                NotifyRuntimeFailure(lastErrorText)
            End If
        End If
    End Sub

    Public Sub SetContext(ByVal owner As Form, ByVal target As Control, ByVal pos As MouseZoomPosition)
        ownerForm = owner
        targetControl = target
        zoomPosition = pos
        ' Recomputes layout at once but does not start updates.
        RefreshLayout()
    End Sub

    Public Sub SetPosition(ByVal pos As MouseZoomPosition)
        zoomPosition = pos
        ' Uses the target's current rectangle and the current size and margin; DPI and targetArea
        ' are not refreshed.
        UpdatePosition()
    End Sub

    Public Sub RefreshLayout()
        ' DPI layout runs before placement because PlaceInArea reads Me.Width, Me.Height and
        ' zoomMargin.
        ApplyDpiLayout()
        SyncOwnerTopMost()
        RefreshTargetArea()
        UpdatePosition()
        lastCursorValid = False
    End Sub

    Private Sub ApplyDpiLayout()
        ' Without a live owner the DPI equals DESIGN_DPI_192, so every scaled value keeps its base
        ' size.
        Dim dpi As Integer = DESIGN_DPI_192
        If ownerForm IsNot Nothing AndAlso Not ownerForm.IsDisposed Then
            dpi = GetDeviceDpi(ownerForm)
        End If
        Dim scaledSize As Size = New Size(ScaleIntegerByDpi(320, dpi), ScaleIntegerByDpi(320, dpi))
        ' Assigned only on change to avoid a needless resize.
        If ClientSize <> scaledSize Then
            ClientSize = scaledSize
        End If
        zoomMargin = ScaleIntegerByDpi(8, dpi)
        zoomBorderWidth = ScaleSingleByDpi(2.0F, dpi)
    End Sub

    Private Function ScaleIntegerByDpi(ByVal value As Integer, ByVal dpi As Integer) As Integer
        ' VB "/" divides in floating point before rounding away from zero. Example: at half of
        ' DESIGN_DPI_192, 320 becomes 160 and 8 becomes 4; the floor of 1 keeps a tiny result from
        ' reaching 0.
        Return Math.Max(1, CInt(Math.Round(((value * dpi) / DESIGN_DPI_192), MidpointRounding.AwayFromZero)))
    End Function

    Private Function ScaleSingleByDpi(ByVal value As Single, ByVal dpi As Integer) As Single
        ' Same scaling without rounding, floored at 1.0.
        Return Math.Max(1.0F, (value * dpi) / DESIGN_DPI_192)
    End Function

    Private Sub timUpdate_Tick(ByVal sender As Object, ByVal e As EventArgs)
        ' A non-forced update, so an unmoved cursor costs nothing.
        If Not UpdateZoomImage() Then
            NotifyRuntimeFailure(lastErrorText)
        End If
    End Sub

    ''' <summary>
    ''' Returns True for every skipped case; only a failed CaptureFrame returns False. force
    ''' bypasses the unchanged-cursor shortcut.
    ''' </summary>
    Private Function UpdateZoomImage(Optional ByVal force As Boolean = False) As Boolean
        ' Runs before the owner checks so TopMost keeps following the owner even while capture is
        ' skipped.
        SyncOwnerTopMost()
        If ownerForm Is Nothing OrElse ownerForm.IsDisposed Then Return True
        If Not ownerForm.Visible Then Return True
        If Not ownerForm.Enabled Then Return True
        If ownerForm.WindowState = FormWindowState.Minimized Then Return True

        Dim cur As Point = Cursor.Position
        ' Compares the raw cursor, not the offset capture point.
        If Not force AndAlso lastCursorValid AndAlso cur = lastCursorPosition Then Return True
        lastCursorPosition = cur
        ' The cache is set before the area checks, so a cursor resting outside the target is not
        ' tested again on each tick.
        lastCursorValid = True
        If targetArea.Width <= 0 OrElse targetArea.Height <= 0 Then Return True
        ' Outside the target the last frame stays on screen unchanged.
        If Not targetArea.Contains(cur) Then Return True
        ' The raw cursor decides whether to capture, but the offset point is what gets sampled.
        Dim capturePoint As Point = GetCapturePosition(cur)
        If Not CaptureFrame(capturePoint) Then Return False
        Invalidate()
        Return True
    End Function

    Private Function GetCapturePosition(ByVal cur As Point) As Point
        ' Without a usable target the raw cursor is used and the offset is ignored.
        If targetControl Is Nothing OrElse targetControl.IsDisposed OrElse Not targetControl.IsHandleCreated Then
            Return cur
        End If

        ' The offset is applied in the target's client coordinates and converted back to screen
        ' coordinates.
        Dim clientPos As Point = targetControl.PointToClient(cur)
        clientPos.Offset(cursorOffsetX, cursorOffsetY)
        Return targetControl.PointToScreen(clientPos)
    End Function

    Private Sub SyncOwnerTopMost()
        If ownerForm IsNot Nothing AndAlso Not ownerForm.IsDisposed Then
            ' TopMost is written only when it differs from the owner's.
            If TopMost <> ownerForm.TopMost Then
                TopMost = ownerForm.TopMost
            End If
        End If
    End Sub

    Private Sub NotifyRuntimeFailure(ByVal message As String)
        If failurePending Then Return
        failurePending = True
        timUpdate.Stop()
        ' Hidden before reporting so a stale frame is not left on screen.
        Hide()
        MouseZoomTool.HandleZoomRuntimeError(message)
    End Sub

    Private Sub UpdatePosition()
        Dim area As Rectangle = GetPlacementArea()
        ' With no usable target the window stays where it is.
        If area.Width <= 0 OrElse area.Height <= 0 Then Return
        PlaceInArea(area, zoomPosition)
    End Sub

    Private Function CaptureFrame(ByVal cur As Point) As Boolean
        If ClientSize.Width <= 0 OrElse ClientSize.Height <= 0 Then
            lastErrorText = "[ERR][MZ][CAP][Invalid client size.]"
            Return False
        End If
        If targetArea.Width <= 0 OrElse targetArea.Height <= 0 Then Return True

        Try
            ' Enough screen pixels to fill the client at zoomScale, plus one so the half-pixel
            ' centering shift leaves no gap. Example: width 320, scale 3 gives ceil(106.67) + 1 =
            ' 108.
            Dim frameWidth As Integer = CInt(Math.Ceiling(ClientSize.Width / CDbl(zoomScale))) + 1
            Dim frameHeight As Integer = CInt(Math.Ceiling(ClientSize.Height / CDbl(zoomScale))) + 1
            ' Integer division picks the cursor column; for 81 columns it is 40, leaving 40 on
            ' each side.
            frameCursorX = frameWidth \ 2
            frameCursorY = frameHeight \ 2
            EnsureFrameImage(frameWidth, frameHeight)

            ' Puts the capture point at frame index (frameCursorX, frameCursorY).
            Dim desiredBounds As Rectangle = New Rectangle(cur.X - frameCursorX, cur.Y - frameCursorY, frameWidth, frameHeight)
            Dim virtualScreen As Rectangle = SystemInformation.VirtualScreen
            ' Clipping to the target and the virtual screen keeps CopyFromScreen inside real
            ' screen pixels; the rest of the frame stays black.
            Dim captureLimit As Rectangle = Rectangle.Intersect(targetArea, virtualScreen)
            Dim visibleBounds As Rectangle = Rectangle.Intersect(desiredBounds, captureLimit)
            Using g As Graphics = Graphics.FromImage(frameImage)
                ' Clearing first makes clipped parts black instead of leftovers from the previous
                ' frame.
                g.Clear(Color.FromArgb(255, 0, 0, 0))
                If visibleBounds.Width > 0 AndAlso visibleBounds.Height > 0 Then
                    ' Example: desired X is 30 pixels left of the target's edge, so visible X
                    ' starts at the edge and destX = 30, leaving columns 0 to 29 black.
                    Dim destX As Integer = visibleBounds.X - desiredBounds.X
                    Dim destY As Integer = visibleBounds.Y - desiredBounds.Y
                    g.CopyFromScreen(visibleBounds.X, visibleBounds.Y, destX, destY, visibleBounds.Size, CopyPixelOperation.SourceCopy)
                End If
            End Using
            ' Success clears any earlier error.
            lastErrorText = ""
            Return True
        Catch ex As Exception
            lastErrorText = String.Format("[ERR][MZ][CAP][{0}][{1}]", ex.GetType().Name, ex.Message)
            Return False
        End Try
    End Function

    Private Sub EnsureFrameImage(ByVal newWidth As Integer, ByVal newHeight As Integer)
        ' A new bitmap is made only when the frame size changes, which happens after a scale or
        ' DPI change.
        If frameImage IsNot Nothing AndAlso (frameImage.Width <> newWidth OrElse frameImage.Height <> newHeight) Then
            frameImage.Dispose()
            frameImage = Nothing
        End If
        If frameImage Is Nothing Then
            frameImage = New Bitmap(newWidth, newHeight)
        End If
    End Sub

    Private Sub RefreshTargetArea()
        ' Reset first so an unusable target leaves an empty area, which makes UpdateZoomImage and
        ' CaptureFrame skip capturing.
        targetArea = Rectangle.Empty
        If targetControl Is Nothing OrElse targetControl.IsDisposed Then Return
        If Not targetControl.IsHandleCreated OrElse Not targetControl.Visible Then Return
        targetArea = targetControl.RectangleToScreen(targetControl.ClientRectangle)
    End Sub

    Private Function GetPlacementArea() As Rectangle
        ' Computed fresh on each call, unlike the targetArea snapshot.
        If targetControl Is Nothing OrElse targetControl.IsDisposed Then Return Rectangle.Empty
        If Not targetControl.IsHandleCreated OrElse Not targetControl.Visible Then Return Rectangle.Empty
        Return targetControl.RectangleToScreen(targetControl.ClientRectangle)
    End Function

    Private Sub DrawCenterCross(ByVal g As Graphics)
        If invertCross Then
            DrawInvertedCenterCross(g)
            Return
        End If
        DrawNormalCenterCross(g)
    End Sub

    Private Sub DrawNormalCenterCross(ByVal g As Graphics)
        ' For a 320-wide client the lines sit at column 160 and row 160.
        Dim centerX As Integer = ClientSize.Width \ 2
        Dim centerY As Integer = ClientSize.Height \ 2
        Dim crossColor As Color = Color.FromArgb(255, 0, 0, 0)
        Using crossPen As Pen = New Pen(crossColor, 1.0F)
            crossPen.DashStyle = DashStyle.Dot
            g.SmoothingMode = SmoothingMode.None
            g.DrawLine(crossPen, centerX, 0, centerX, ClientSize.Height - 1)
            g.DrawLine(crossPen, 0, centerY, ClientSize.Width - 1, centerY)
        End Using
    End Sub

    Private Sub DrawInvertedCenterCross(ByVal g As Graphics)
        If ClientSize.Width <= 0 Then Return
        If ClientSize.Height <= 0 Then Return

        ' lineWidth resolves to 1, so lineLeft and lineTop equal the center.
        Dim lineWidth As Integer = Math.Max(1, CInt(Math.Round(1.0R)))
        Dim centerX As Integer = ClientSize.Width \ 2
        Dim centerY As Integer = ClientSize.Height \ 2
        Dim lineLeft As Integer = centerX - ((lineWidth - 1) \ 2)
        Dim lineTop As Integer = centerY - ((lineWidth - 1) \ 2)
        ' The Graphics cannot be used while its HDC is held; Finally releases it even if drawing
        ' throws.
        Dim hdc As IntPtr = g.GetHdc()
        Try
            ' The horizontal line is split around the vertical one so the crossing pixel is
            ' inverted once; a second inversion would restore it. Example for 320: vertical at
            ' 160, left part 0 to 159, right part 161 to 319.
            InvertDashedLine(hdc, True, lineLeft, 0, ClientSize.Height, lineWidth)
            If lineLeft > 0 Then
                InvertDashedLine(hdc, False, lineTop, 0, lineLeft, lineWidth)
            End If
            Dim rightLineStart As Integer = lineLeft + lineWidth
            If rightLineStart < ClientSize.Width Then
                InvertDashedLine(hdc, False, lineTop, rightLineStart, ClientSize.Width - rightLineStart, lineWidth)
            End If
        Finally
            g.ReleaseHdc(hdc)
        End Try
    End Sub

    Private Sub InvertDashedLine(ByVal hdc As IntPtr, ByVal vertical As Boolean, ByVal fixedPos As Integer, ByVal startPos As Integer, ByVal length As Integer, ByVal lineWidth As Integer)
        ' Zero handle or empty length draws nothing.
        If hdc = IntPtr.Zero Then Return
        If length <= 0 Then Return
        Dim pattern() As Integer = GetDashPattern(lineWidth)
        Dim currentPos As Integer = startPos
        Dim remaining As Integer = length
        Dim patternIndex As Integer = 0
        Dim isVisible As Boolean = True
        ' Walks the pattern, inverting on-segments and skipping off-segments.
        Do While remaining > 0
            ' The last segment is cut to what remains. Example: unit 1, length 5 inverts positions
            ' 0, 2 and 4.
            Dim segmentLength As Integer = Math.Min(pattern(patternIndex), remaining)
            If isVisible AndAlso segmentLength > 0 Then
                If vertical Then
                    PatBlt(hdc, fixedPos, currentPos, lineWidth, segmentLength, DSTINVERT)
                Else
                    PatBlt(hdc, currentPos, fixedPos, segmentLength, lineWidth, DSTINVERT)
                End If
            End If
            currentPos += segmentLength
            remaining -= segmentLength
            patternIndex = (patternIndex + 1) Mod pattern.Length
            isVisible = Not isVisible
        Loop
    End Sub

    Private Function GetDashPattern(ByVal lineWidth As Integer) As Integer()
        Dim unit As Integer = Math.Max(1, lineWidth)
        ' The selector is the constant DashStyle.Dot, so the pattern returned is one unit on, one
        ' unit off. The Case Else pattern would be one solid run because InvertDashedLine clips it
        ' to the length.
        Select Case DashStyle.Dot
            Case DashStyle.Dash
                Return New Integer() {3 * unit, 2 * unit}
            Case DashStyle.Dot
                Return New Integer() {1 * unit, 1 * unit}
            Case DashStyle.DashDot
                Return New Integer() {3 * unit, 2 * unit, 1 * unit, 2 * unit}
            Case DashStyle.DashDotDot
                Return New Integer() {3 * unit, 2 * unit, 1 * unit, 2 * unit, 1 * unit, 2 * unit}
            Case Else
                Return New Integer() {Integer.MaxValue, 1}
        End Select
    End Function

    Private Sub DrawPanelBorder(ByVal g As Graphics)
        If ClientSize.Width <= 0 Then Return
        If ClientSize.Height <= 0 Then Return
        Dim borderColor As Color = Color.FromArgb(255, 0, 0, 0)
        ' With center alignment, insetting by half the pen width keeps the stroke inside the
        ' client. Example: width 2, client 320 gives edges at 1 and 318, stroke covering 0 to 319.
        Dim borderInset As Single = zoomBorderWidth / 2.0F
        Dim borderLeft As Single = borderInset
        Dim borderTop As Single = borderInset
        Dim borderRight As Single = CSng(ClientSize.Width - 1) - borderInset
        Dim borderBottom As Single = CSng(ClientSize.Height - 1) - borderInset
        ' Skips a client too small to hold the border.
        If borderRight < borderLeft Then Return
        If borderBottom < borderTop Then Return
        Using borderPen As Pen = New Pen(borderColor, zoomBorderWidth)
            borderPen.DashStyle = DashStyle.Solid
            borderPen.Alignment = PenAlignment.Center
            g.SmoothingMode = SmoothingMode.None
            g.DrawRectangle(borderPen, borderLeft, borderTop, borderRight - borderLeft, borderBottom - borderTop)
        End Using
    End Sub

    Private Sub PlaceInArea(ByVal area As Rectangle, ByVal pos As MouseZoomPosition)
        Dim placeLeft As Integer
        Dim placeTop As Integer
        ' Case Else covers BottomRight and any other value.
        Select Case pos
            Case MouseZoomPosition.TopLeft
                placeLeft = area.Left + zoomMargin
                placeTop = area.Top + zoomMargin
            Case MouseZoomPosition.TopRight
                ' Example: target right edge 1000, window width 320, margin 8 gives left 672.
                placeLeft = area.Right - Me.Width - zoomMargin
                placeTop = area.Top + zoomMargin
            Case MouseZoomPosition.BottomLeft
                placeLeft = area.Left + zoomMargin
                placeTop = area.Bottom - Me.Height - zoomMargin
            Case Else
                placeLeft = area.Right - Me.Width - zoomMargin
                placeTop = area.Bottom - Me.Height - zoomMargin
        End Select
        ' Location is written only when it changes, avoiding a redundant move.
        If Location <> New Point(placeLeft, placeTop) Then
            Location = New Point(placeLeft, placeTop)
        End If
    End Sub

    Private Function ApplyCaptureExclusion() As Boolean
        ' SetWindowDisplayAffinity needs a real window handle.
        If Not Me.IsHandleCreated Then
            lastErrorText = "[ERR][MZ][WDA][Handle not created.]"
            Return False
        End If
        If Not SetWindowDisplayAffinity(Me.Handle, WDA_EXCLUDEFROMCAPTURE) Then
            Dim err As Integer = Marshal.GetLastWin32Error()
            ' Records the Win32 error code for LastErrorMessage.
            lastErrorText = String.Format("[ERR][MZ][WDA][{0}]", err.ToString())
            Return False
        End If
        lastErrorText = ""
        Return True
    End Function

End Class
