' Stand-in for GMap.NET (no tiles, no network): the WinForms map control, overlays, markers,
' routes and polygons, with only the members Turbo GPX uses. It paints them on a plain background.
Imports System
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports GMap.NET.MapProviders
Imports GMap.NET.Projections

Namespace GMap.NET.WindowsForms

    Public Enum MarkerTooltipMode
        OnMouseOver
    End Enum

    ''' <summary>
    ''' Map control. The centre of the client area is Position; local points are Web Mercator pixels
    ''' at the current Zoom relative to it, without the Bearing rotation (the painting turns by -Bearing
    ''' about the centre).
    ''' </summary>
    Public Class GMapControl
        Inherits UserControl

        Public Event OnMarkerClick(item As GMapMarker, e As MouseEventArgs)
        Public Event OnMarkerEnter(item As GMapMarker)
        Public Event OnMarkerLeave(item As GMapMarker)
        Public Event OnPositionChanged(point As PointLatLng)
        Public Event OnMapZoomChanged()

        Private _position As PointLatLng
        Private _zoom As Double = 2
        Private _bearing As Single
        Private _hover As GMapMarker
        Private _dragFrom As Point?
        Private _dragged As Boolean

        Public Sub New()
            DoubleBuffered = True
            ResizeRedraw = True
            AddHandler Overlays.CollectionChanged,
                Sub(s As Object, e As NotifyCollectionChangedEventArgs)
                    If e.NewItems IsNot Nothing Then
                        For Each ov As GMapOverlay In e.NewItems
                            ov._control = Me
                        Next
                    End If
                    Invalidate()
                End Sub
        End Sub

        Public ReadOnly Property Overlays As New ObservableCollection(Of GMapOverlay)
        Public Property MapProvider As GMapProvider
        Public Property CacheLocation As String
        Public Property MinZoom As Integer = 2
        Public Property MaxZoom As Integer = 17
        Public Property CanDragMap As Boolean = True
        Public Property MarkersEnabled As Boolean = True
        Public Property RoutesEnabled As Boolean = True
        Public Property PolygonsEnabled As Boolean = True
        Public Property ShowCenter As Boolean = True
        ''' <summary>Held only: there are no tiles to invert.</summary>
        Public Property NegativeMode As Boolean
        ''' <summary>While True, Invalidate does nothing (Refresh still repaints).</summary>
        Public Property HoldInvalidation As Boolean

        Public ReadOnly Property Manager As GMaps
            Get
                Return GMaps.Instance
            End Get
        End Property

        Public Property Position As PointLatLng
            Get
                Return _position
            End Get
            Set(value As PointLatLng)
                _position = value
                RaiseEvent OnPositionChanged(value)
                Invalidate()
            End Set
        End Property

        ''' <summary>Clamped to MinZoom..MaxZoom.</summary>
        Public Property Zoom As Double
            Get
                Return _zoom
            End Get
            Set(value As Double)
                Dim z As Double = Math.Max(MinZoom, Math.Min(MaxZoom, value))
                If z = _zoom Then Return
                _zoom = z
                RaiseEvent OnMapZoomChanged()
                Invalidate()
            End Set
        End Property

        Public Property Bearing As Single
            Get
                Return _bearing
            End Get
            Set(value As Single)
                _bearing = value
                Invalidate()
            End Set
        End Property

        ''' <summary>Area shown by the client rectangle (rotation ignored); empty while it has no size.</summary>
        Public ReadOnly Property ViewArea As RectLatLng
            Get
                If ClientSize.Width <= 0 OrElse ClientSize.Height <= 0 Then Return New RectLatLng()
                Dim tl = FromLocalToLatLng(0, 0)
                Dim br = FromLocalToLatLng(ClientSize.Width, ClientSize.Height)
                Return New RectLatLng With {.Lat = tl.Lat, .Lng = tl.Lng, .WidthLng = br.Lng - tl.Lng, .HeightLat = tl.Lat - br.Lat}
            End Get
        End Property

        Public Function FromLatLngToLocal(p As PointLatLng) As GPoint
            Dim x, y, cx, cy As Double
            MercatorProjection.ToPixel(p.Lat, p.Lng, _zoom, x, y)
            MercatorProjection.ToPixel(_position.Lat, _position.Lng, _zoom, cx, cy)
            Return New GPoint(CLng(Math.Floor(x - cx + 0.5)) + ClientSize.Width \ 2, CLng(Math.Floor(y - cy + 0.5)) + ClientSize.Height \ 2)
        End Function

        Public Function FromLocalToLatLng(x As Integer, y As Integer) As PointLatLng
            Dim cx, cy As Double
            MercatorProjection.ToPixel(_position.Lat, _position.Lng, _zoom, cx, cy)
            Return MercatorProjection.ToLatLng(cx + x - ClientSize.Width \ 2, cy + y - ClientSize.Height \ 2, _zoom)
        End Function

        Public Shadows Sub Invalidate()
            If Not HoldInvalidation Then MyBase.Invalidate()
        End Sub

        ''' <summary>No tiles to reload: repaints only.</summary>
        Public Sub ReloadMap()
            Invalidate()
        End Sub

        Private Function ToLocal(p As PointLatLng) As Point
            Dim g = FromLatLngToLocal(p)
            Return New Point(CInt(Math.Max(-4000000L, Math.Min(4000000L, g.X))), CInt(Math.Max(-4000000L, Math.Min(4000000L, g.Y))))
        End Function

        Private Function ToLocal(pts As List(Of PointLatLng)) As Point()
            Return pts.ConvertAll(AddressOf ToLocal).ToArray()
        End Function

        ''' <summary>Sets each marker's LocalPosition (local point of Position plus Offset).</summary>
        Private Sub LayoutMarkers()
            For Each ov In Overlays
                For Each m In ov.Markers
                    Dim p = ToLocal(m.Position)
                    m.LocalPosition = New Point(p.X + m.Offset.X, p.Y + m.Offset.Y)
                Next
            Next
        End Sub

        ''' <summary>Topmost visible, hit-testable marker under a client point.</summary>
        Private Function MarkerAt(pt As Point) As GMapMarker
            If Not MarkersEnabled Then Return Nothing
            LayoutMarkers()
            If _bearing <> 0 Then
                Dim a = {pt}
                Using mx As New Matrix()
                    mx.RotateAt(_bearing, New PointF(ClientSize.Width / 2.0F, ClientSize.Height / 2.0F))
                    mx.TransformPoints(a)
                End Using
                pt = a(0)
            End If
            For i = Overlays.Count - 1 To 0 Step -1
                Dim ms = Overlays(i).Markers
                For j = ms.Count - 1 To 0 Step -1
                    If ms(j).IsVisible AndAlso ms(j).IsHitTestVisible AndAlso ms(j).LocalArea.Contains(pt) Then Return ms(j)
                Next
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' No tiles are drawn, so the overlays sit on the control's plain BackColor, where GMap.NET
        ''' paints map tiles beneath them.
        ''' </summary>
        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            Dim g = e.Graphics
            Dim cx = ClientSize.Width / 2.0F, cy = ClientSize.Height / 2.0F
            LayoutMarkers()
            Dim st = g.Save()
            g.SmoothingMode = SmoothingMode.AntiAlias
            If _bearing <> 0 Then
                g.TranslateTransform(cx, cy)
                g.RotateTransform(-_bearing)
                g.TranslateTransform(-cx, -cy)
            End If
            For Each ov In Overlays
                If PolygonsEnabled Then
                    For Each pg In ov.Polygons
                        If Not pg.IsVisible OrElse pg.Points.Count < 3 Then Continue For
                        Dim pts = ToLocal(pg.Points)
                        If pg.Fill IsNot Nothing Then g.FillPolygon(pg.Fill, pts)
                        If pg.Stroke IsNot Nothing Then g.DrawPolygon(pg.Stroke, pts)
                    Next
                End If
                If RoutesEnabled Then
                    For Each rt In ov.Routes
                        If rt.IsVisible AndAlso rt.Stroke IsNot Nothing AndAlso rt.Points.Count >= 2 Then g.DrawLines(rt.Stroke, ToLocal(rt.Points))
                    Next
                End If
                If MarkersEnabled Then
                    For Each m In ov.Markers
                        If m.IsVisible Then m.OnRender(g)
                    Next
                End If
            Next
            If _hover IsNot Nothing AndAlso _hover.IsVisible AndAlso Not String.IsNullOrEmpty(_hover.ToolTipText) Then
                Dim r = _hover.LocalArea
                Dim sz = g.MeasureString(_hover.ToolTipText, Font)
                Dim box As New RectangleF(r.Right + 4, r.Top, sz.Width + 6, sz.Height + 4)
                g.FillRectangle(SystemBrushes.Info, box)
                g.DrawRectangle(Pens.Gray, box.X, box.Y, box.Width, box.Height)
                g.DrawString(_hover.ToolTipText, Font, SystemBrushes.InfoText, box.X + 3, box.Y + 2)
            End If
            g.Restore(st)
            If ShowCenter Then
                g.DrawLine(Pens.Red, cx - 5, cy, cx + 5, cy)
                g.DrawLine(Pens.Red, cx, cy - 5, cx, cy + 5)
            End If
        End Sub

        Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
            _dragged = False
            ' Drags with the left button, whereas GMap.NET's control drags with its DragButton,
            ' which is the right button by default.
            If CanDragMap AndAlso e.Button = MouseButtons.Left Then _dragFrom = e.Location
            MyBase.OnMouseDown(e)
        End Sub

        Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
            If _dragFrom.HasValue Then
                Dim dx = e.X - _dragFrom.Value.X, dy = e.Y - _dragFrom.Value.Y
                If Not _dragged AndAlso Math.Abs(dx) + Math.Abs(dy) >= 3 Then _dragged = True
                If _dragged Then
                    Position = FromLocalToLatLng(ClientSize.Width \ 2 - dx, ClientSize.Height \ 2 - dy)
                    _dragFrom = e.Location
                End If
            Else
                Dim m = MarkerAt(e.Location)
                If m IsNot _hover Then
                    If _hover IsNot Nothing Then RaiseEvent OnMarkerLeave(_hover)
                    _hover = m
                    If m IsNot Nothing Then RaiseEvent OnMarkerEnter(m)
                    MyBase.Invalidate()
                End If
            End If
            MyBase.OnMouseMove(e)
        End Sub

        Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
            _dragFrom = Nothing
            MyBase.OnMouseUp(e)
        End Sub

        ''' <summary>A drag is not a click. Otherwise MouseClick, then OnMarkerClick for the marker under the mouse.</summary>
        Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
            If _dragged Then Return
            MyBase.OnMouseClick(e)
            Dim m = MarkerAt(e.Location)
            If m IsNot Nothing Then RaiseEvent OnMarkerClick(m, e)
        End Sub

        Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
            ' Zooms one whole level about the centre and leaves Position unchanged: at zoom 3.4 a
            ' forward notch gives 4 and a backward one gives 2. By default GMap.NET also moves the
            ' map toward the mouse.
            Zoom = Math.Round(_zoom) + Math.Sign(e.Delta)
            MyBase.OnMouseWheel(e)
        End Sub

        Protected Overrides Sub OnMouseLeave(e As EventArgs)
            If _hover IsNot Nothing Then
                RaiseEvent OnMarkerLeave(_hover)
                _hover = Nothing
                MyBase.Invalidate()
            End If
            MyBase.OnMouseLeave(e)
        End Sub
    End Class

    ''' <summary>A layer of markers, routes and polygons; adding an item sets its Overlay.</summary>
    Public Class GMapOverlay
        Friend _control As GMapControl

        Public Sub New(id As String)
            Me.Id = id
            AddHandler Markers.CollectionChanged, AddressOf ItemsChanged
            AddHandler Routes.CollectionChanged, AddressOf ItemsChanged
            AddHandler Polygons.CollectionChanged, AddressOf ItemsChanged
        End Sub

        Public Property Id As String
        Public ReadOnly Property Markers As New ObservableCollection(Of GMapMarker)
        Public ReadOnly Property Routes As New ObservableCollection(Of GMapRoute)
        Public ReadOnly Property Polygons As New ObservableCollection(Of GMapPolygon)

        Public ReadOnly Property Control As GMapControl
            Get
                Return _control
            End Get
        End Property

        Private Sub ItemsChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
            If e.NewItems IsNot Nothing Then
                For Each o In e.NewItems
                    If TypeOf o Is GMapMarker Then DirectCast(o, GMapMarker)._overlay = Me
                    If TypeOf o Is GMapRoute Then DirectCast(o, GMapRoute)._overlay = Me
                    If TypeOf o Is GMapPolygon Then DirectCast(o, GMapPolygon)._overlay = Me
                Next
            End If
            If _control IsNot Nothing Then _control.Invalidate()
        End Sub
    End Class

    ''' <summary>
    ''' Base marker. The control sets LocalPosition (local point of Position plus Offset) before it
    ''' paints or hit-tests; LocalArea is LocalPosition with Size. Subclasses draw in OnRender.
    ''' </summary>
    Public MustInherit Class GMapMarker
        Implements IDisposable
        Friend _overlay As GMapOverlay

        Protected Sub New(pos As PointLatLng)
            Position = pos
        End Sub

        Public Property Position As PointLatLng
        Public Property LocalPosition As Point
        Public Property Offset As Point
        Public Property Size As Size
        Public Property Tag As Object
        Public Property IsVisible As Boolean = True
        Public Property IsHitTestVisible As Boolean = True
        Public Property ToolTipText As String
        Public Property ToolTipMode As MarkerTooltipMode

        Public ReadOnly Property Overlay As GMapOverlay
            Get
                Return _overlay
            End Get
        End Property

        Public ReadOnly Property LocalArea As Rectangle
            Get
                Return New Rectangle(LocalPosition, Size)
            End Get
        End Property

        Public Overridable Sub OnRender(g As Graphics)
        End Sub

        Public Overridable Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class GMapRoute
        Friend _overlay As GMapOverlay

        Public Sub New(points As IEnumerable(Of PointLatLng), name As String)
            Me.Points = New List(Of PointLatLng)(points)
            Me.Name = name
        End Sub

        Public ReadOnly Property Points As List(Of PointLatLng)
        Public Property Name As String
        Public Property Stroke As Pen = New Pen(Color.FromArgb(144, Color.MidnightBlue), 5)
        Public Property IsVisible As Boolean = True

        Public ReadOnly Property Overlay As GMapOverlay
            Get
                Return _overlay
            End Get
        End Property
    End Class

    Public Class GMapPolygon
        Friend _overlay As GMapOverlay

        Public Sub New(points As List(Of PointLatLng), name As String)
            Me.Points = New List(Of PointLatLng)(points)
            Me.Name = name
        End Sub

        Public ReadOnly Property Points As List(Of PointLatLng)
        Public Property Name As String
        Public Property Fill As Brush = New SolidBrush(Color.FromArgb(40, Color.Blue))
        Public Property Stroke As Pen = New Pen(Color.FromArgb(155, Color.MidnightBlue), 3)
        Public Property IsVisible As Boolean = True

        Public ReadOnly Property Overlay As GMapOverlay
            Get
                Return _overlay
            End Get
        End Property
    End Class

End Namespace

Namespace GMap.NET.WindowsForms.Markers

    Public Enum GMarkerGoogleType
        green
        yellow
        red
        red_small
        red_dot
        blue_small
    End Enum

    ''' <summary>Pin marker: its bitmap, or a plain coloured pin whose tip is at Position.</summary>
    Public Class GMarkerGoogle
        Inherits GMapMarker

        Private ReadOnly _bmp As Bitmap
        Private ReadOnly _color As Color

        ''' <summary>
        ''' Draws a plain pin coloured by the part of the type name before any underscore, so
        ''' red_small and red_dot are both red. Underscored types get 12 by 20 pixels with Offset
        ''' (-6, -20), and the others get 20 by 34. GMap.NET instead loads a picture for each type.
        ''' </summary>
        Public Sub New(p As PointLatLng, type As GMarkerGoogleType)
            MyBase.New(p)
            Dim name = type.ToString()
            _color = Color.FromName(name.Split("_"c)(0))
            Size = If(name.Contains("_"), New Size(12, 20), New Size(20, 34))
            Offset = New Point(-Size.Width \ 2, -Size.Height)
        End Sub

        Public Sub New(p As PointLatLng, bmp As Bitmap)
            MyBase.New(p)
            _bmp = bmp
            If bmp IsNot Nothing Then Size = bmp.Size
            Offset = New Point(-Size.Width \ 2, -Size.Height)
        End Sub

        ''' <summary>Releases the marker's bitmap.</summary>
        Public Overrides Sub Dispose()
            If _bmp IsNot Nothing Then _bmp.Dispose()
        End Sub

        Public Overrides Sub OnRender(g As Graphics)
            Dim r = LocalArea
            If _bmp IsNot Nothing Then
                g.DrawImage(_bmp, r)
                Return
            End If
            Dim d = r.Width
            Using b As New SolidBrush(_color)
                g.FillPolygon(b, {New Point(r.X + d \ 8, r.Y + d * 3 \ 4), New Point(r.Right - d \ 8, r.Y + d * 3 \ 4), New Point(r.X + d \ 2, r.Bottom)})
                g.FillEllipse(b, r.X, r.Y, d, d)
            End Using
            g.DrawEllipse(Pens.Black, r.X, r.Y, d - 1, d - 1)
            g.FillEllipse(Brushes.Black, r.X + d \ 2 - d \ 6, r.Y + d \ 2 - d \ 6, d \ 3, d \ 3)
        End Sub
    End Class

End Namespace
