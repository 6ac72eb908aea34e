Option Strict On

Imports GMap.NET
Imports GMap.NET.WindowsForms

''' <summary>
''' Ring markers of the map-edit points (MapEditMarkersDirect, MapEditOneMarker).
''' </summary>
Public Module GMapRingMarkers

    ''' <summary>
    ''' Adds a ring of the given radius and line width at lat/lng to overlay and returns it.
    ''' drawBorder outlines the ring in borderColor; addCenterCross draws a small cross in
    ''' crossColor at its centre. Returns Nothing without an overlay.
    ''' </summary>
    Public Function AddRingMarker(overlay As GMapOverlay, lat As Double, lng As Double, ringColor As Color,
                                  radius As Integer, ringWidth As Single, drawBorder As Boolean, borderColor As Color,
                                  addCenterCross As Boolean, crossColor As Color) As GMapMarker
        If overlay Is Nothing Then Return Nothing
        Dim mk As New RingMarker(New PointLatLng(lat, lng), ringColor, Math.Max(1, radius), ringWidth,
                                 drawBorder, borderColor, addCenterCross, crossColor)
        overlay.Markers.Add(mk)
        Return mk
    End Function

    Private NotInheritable Class RingMarker
        Inherits GMapMarker

        Private ReadOnly _ringColor As Color
        Private ReadOnly _radius As Integer
        Private ReadOnly _ringWidth As Single
        Private ReadOnly _drawBorder As Boolean
        Private ReadOnly _borderColor As Color
        Private ReadOnly _addCenterCross As Boolean
        Private ReadOnly _crossColor As Color

        Public Sub New(pos As PointLatLng, ringColor As Color, radius As Integer, ringWidth As Single,
                       drawBorder As Boolean, borderColor As Color, addCenterCross As Boolean, crossColor As Color)
            MyBase.New(pos)
            _ringColor = ringColor
            _radius = radius
            _ringWidth = ringWidth
            _drawBorder = drawBorder
            _borderColor = borderColor
            _addCenterCross = addCenterCross
            _crossColor = crossColor
            ' The marker area covers the ring and its outline; Offset centres it on the point.
            Dim half As Integer = radius + CInt(Math.Ceiling(ringWidth / 2.0F)) + 2
            Size = New Size(half * 2, half * 2)
            Offset = New Point(-half, -half)
        End Sub

        Public Overrides Sub OnRender(g As Graphics)
            Dim cx As Single = LocalPosition.X + Size.Width / 2.0F
            Dim cy As Single = LocalPosition.Y + Size.Height / 2.0F
            Dim r As Single = _radius
            Dim oldMode = g.SmoothingMode
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            If _drawBorder Then
                ' A 1 px outline on both edges of the ring.
                Using p As New Pen(_borderColor, _ringWidth + 2.0F)
                    g.DrawEllipse(p, cx - r, cy - r, r * 2, r * 2)
                End Using
            End If
            Using p As New Pen(_ringColor, _ringWidth)
                g.DrawEllipse(p, cx - r, cy - r, r * 2, r * 2)
            End Using
            If _addCenterCross Then
                Dim c As Single = Math.Max(2.0F, r / 3.0F)
                Using p As New Pen(_crossColor, 1.0F)
                    g.DrawLine(p, cx - c, cy, cx + c, cy)
                    g.DrawLine(p, cx, cy - c, cx, cy + c)
                End Using
            End If
            g.SmoothingMode = oldMode
        End Sub
    End Class

End Module
