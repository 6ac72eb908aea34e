Imports GMap.NET
Imports GMap.NET.MapProviders
Imports GMap.NET.WindowsForms

Public Module MapStitchCapture

    Public Const TILECAP_MAX_SIDE_PX As Integer = 24000
    Public Const TILECAP_MAX_PIXELS As Long = 300000000L
    Public Const TILECAP_MAX_BYTES As Long = 1200000000L

    Private Const MAX_CAPTURE_SIDE As Integer = 8192

    ''' <summary>
    ''' Rendert die *momentane* Kartenansicht off-screen.
    ''' </summary>
    ''' <param name="gmc">Die sichtbare Kartensteuerung</param>
    ''' <param name="zoom">Zoomfaktor. Ohne Wert wird der 
    ''' aktuelle Zoom von <paramref name="gmc"/> benutzt.</param>
    ''' <param name="viewOverlay">Overlay mit aktuell sichtbarem Inhalt.</param>
    ''' <param name="paddingPx">Pixelrand um den Inhaltsbereich. Rand oder Abstand.</param>
    ''' <returns></returns>
    Public Function RenderBitmapViaShadowControl(
        ByVal gmc As GMapControl,
        ByVal zoom As Integer?,
        ByVal viewOverlay As GMapOverlay,
        ByVal paddingPx As Integer,
        Optional ByVal overrideTrackWidthPx As Single? = Nothing,
        Optional ByVal includeUi As Boolean = False,
        Optional ByVal bgColor As System.Drawing.Color = Nothing,
        Optional ByVal progress As Action(Of Integer, Integer) = Nothing) As System.Drawing.Bitmap

        ' Progress runs from 0 to 4 of 4. Steps 3 and 4 are reported together at the end.
        Dim TOTAL_STEPS As Integer = 4
        Dim reportStep As Action(Of Integer) = Sub(n As Integer)
                                                   If progress IsNot Nothing Then progress(n, TOTAL_STEPS)
                                               End Sub
        reportStep(0)

        If gmc Is Nothing OrElse viewOverlay Is Nothing Then Return Nothing

        ' Zoom bestimmen
        Dim baseZoomInt As Integer
        If zoom.HasValue Then
            baseZoomInt = zoom.Value
        Else
            baseZoomInt = CInt(gmc.Zoom)
        End If

        ' A zoom outside the control's range returns Nothing and is not clamped.
        If baseZoomInt < gmc.MinZoom OrElse baseZoomInt > gmc.MaxZoom Then Return Nothing

        If paddingPx < 0 Then paddingPx = 0
        ' A colour left as Nothing arrives as Color.Empty and falls back to white.
        If bgColor.IsEmpty Then bgColor = System.Drawing.Color.White

        ' --- 1) Bounds in Pixelkoordinaten des aktuellen Zooms ---
        Dim provider As GMapProvider = gmc.MapProvider
        If provider Is Nothing OrElse provider.Projection Is Nothing Then Return Nothing
        Dim proj As PureProjection = provider.Projection

        ' Alle sichtbaren Punkte einsammeln (nur Tracks + evtl. Marker)
        Dim allPoints As New System.Collections.Generic.List(Of PointLatLng)()

        If viewOverlay.Routes IsNot Nothing Then
            For Each rte As GMapRoute In viewOverlay.Routes
                If rte Is Nothing OrElse rte.Points Is Nothing Then Continue For
                allPoints.AddRange(rte.Points)
            Next
        End If

        ' Fallback – falls keine Routen, aber Waypoints vorhanden sind
        If allPoints.Count = 0 AndAlso viewOverlay.Markers IsNot Nothing Then
            For Each mrk As GMapMarker In viewOverlay.Markers
                If mrk Is Nothing Then Continue For
                allPoints.Add(mrk.Position)
            Next
        End If

        If allPoints.Count = 0 Then Return Nothing

        ' Bounds are absolute pixel coordinates at the chosen zoom, and each zoom step doubles
        ' them.
        Dim minPX As Long = Long.MaxValue
        Dim minPY As Long = Long.MaxValue
        Dim maxPX As Long = Long.MinValue
        Dim maxPY As Long = Long.MinValue

        For Each pt As PointLatLng In allPoints
            Dim px As GPoint = proj.FromLatLngToPixel(pt.Lat, pt.Lng, baseZoomInt)

            If px.X < minPX Then minPX = px.X
            If px.Y < minPY Then minPY = px.Y

            If px.X > maxPX Then maxPX = px.X
            If px.Y > maxPY Then maxPY = px.Y
        Next

        ' Spezialfall: nur ein einziger Punkt im Overlay (Waypoint)
        If allPoints.Count = 1 Then
            Dim expand As Long = Math.Max(1, paddingPx)
            minPX -= expand
            minPY -= expand
            maxPX += expand
            maxPY += expand
        End If

        ' Reine Bildgröße (ohne Rand)
        Dim inhaltsbreite As Long = maxPX - minPX
        Dim inhaltshoehe As Long = maxPY - minPY

        ' Mit Rand/Abstand
        Dim finaleBreite As Long = inhaltsbreite + (paddingPx * 2)
        Dim finaleHoehe As Long = inhaltshoehe + (paddingPx * 2)

        ' Several points that all coincide, with no padding, give size zero and return Nothing.
        If finaleBreite <= 0 OrElse finaleHoehe <= 0 Then
            Return Nothing
        ElseIf finaleBreite > MAX_CAPTURE_SIDE OrElse finaleHoehe > MAX_CAPTURE_SIDE Then
            Return Nothing
        End If

        ' Offscreen-Kartensteuerung
        Dim gmcNeu As New GMapControl()

        ' Ansichtsgröße
        gmcNeu.Width = CInt(finaleBreite)
        gmcNeu.Height = CInt(finaleHoehe)

        ' Gleicher Kartenanbieter/Style
        gmcNeu.MapProvider = provider

        gmcNeu.Manager.Mode = gmc.Manager.Mode
        gmcNeu.CacheLocation = gmc.CacheLocation

        ' Zoomgrenzen
        gmcNeu.MinZoom = gmc.MinZoom
        gmcNeu.MaxZoom = gmc.MaxZoom

        ' Zoomstufe
        gmcNeu.Zoom = baseZoomInt

        ' Keine Kartendrehung
        gmcNeu.Bearing = 0

        ' Kein Dragging
        gmcNeu.CanDragMap = False

        ' Marker, Polygone und Routen anzeigen
        gmcNeu.MarkersEnabled = True
        gmcNeu.PolygonsEnabled = True
        gmcNeu.RoutesEnabled = True

        ' Kein Zirkel im Fadenkreuz zur kartenmitte
        gmcNeu.ShowCenter = False

        ' Darstellungsart. 
        gmcNeu.NegativeMode = gmc.NegativeMode

        ' Canvas ist weiß, kann durch bgColor Übergabe gefüllt werden.
        ' Fallback 'Weiß'.
        gmcNeu.BackColor = bgColor

        ' Mittelpunkt so wählen, dass Inhalt innerhalb Canvas liegt.
        Dim upperLeftX As Long = minPX - paddingPx
        Dim upperLeftY As Long = minPY - paddingPx

        ' The centre of the padded canvas is found in pixels and turned back into latitude and
        ' longitude, so the off-screen control frames exactly the content box. Integer division
        ' rounds down: upperLeftX 1000 with width 801 gives centre 1400.
        Dim innenCentreX As Long = upperLeftX + (finaleBreite \ 2)
        Dim innenCentreY As Long = upperLeftY + (finaleHoehe \ 2)

        Dim centerLatLng As PointLatLng = proj.FromPixelToLatLng(New GPoint(innenCentreX, innenCentreY), baseZoomInt)
        gmcNeu.Position = centerLatLng

        ' --- 3) Overlay im neuen Control befüllen ---
        Dim viewOverlaykopie As New GMapOverlay("shadowView")

        ' Tracks kopieren
        If viewOverlay.Routes IsNot Nothing Then
            For Each origRoute In viewOverlay.Routes
                If origRoute Is Nothing OrElse origRoute.Points Is Nothing Then Continue For

                ' Punkte-array kopieren
                ' Shallow Copy reicht, lediglich für darstellung benötigt
                Dim copyRoute As New GMapRoute(New Collections.Generic.List(Of PointLatLng)(origRoute.Points), origRoute.Name)
                ' Strichstärke: 'overrideTrackWidthPx' hat Vorrang.
                If origRoute.Stroke IsNot Nothing Then
                    Dim pen As Pen = CType(origRoute.Stroke.Clone(), Pen)
                    ' Zero or a negative override keeps the original pen width.
                    If overrideTrackWidthPx.HasValue AndAlso overrideTrackWidthPx.Value > 0 Then
                        pen.Width = overrideTrackWidthPx.Value
                    End If
                    copyRoute.Stroke = pen
                End If
                viewOverlaykopie.Routes.Add(copyRoute)
            Next
        End If

#Disable Warning BC42016
        ' Falls keine Routen vorhanden sind, aber Waypoints
        If viewOverlaykopie.Routes.Count = 0 AndAlso viewOverlay.Markers IsNot Nothing Then
            For Each origMarker In viewOverlay.Markers
                If origMarker Is Nothing Then Continue For

                Dim pkt = New GMap.NET.WindowsForms.Markers.GMarkerGoogle(origMarker.Position, GMap.NET.WindowsForms.Markers.GMarkerGoogleType.red_small)
                viewOverlaykopie.Markers.Add(pkt)
            Next
        End If
#Enable Warning BC42016

        ' Overlay an neue Kartensteuerung übergeben
        gmcNeu.Overlays.Add(viewOverlaykopie)
        reportStep(1)

        ' --- 4) Bitmap render ziel ---
        Dim canvas As New System.Drawing.Bitmap(
            CInt(finaleBreite),
            CInt(finaleHoehe),
            System.Drawing.Imaging.PixelFormat.Format32bppArgb)

        ' Clearing first keeps bgColor in any area the control does not paint.
        Using g As Graphics = Graphics.FromImage(canvas)
            g.Clear(bgColor)
        End Using
        gmcNeu.DrawToBitmap(canvas, New Drawing.Rectangle(0, 0, canvas.Width, canvas.Height))
        gmcNeu.Dispose()
        reportStep(2)

        ' Stichwort Quellverzeichnis d.h. © OpenStreetMap contributors muss gegeben sein.
        Using g As Graphics = Graphics.FromImage(canvas)
            Dim attr As String = "© OpenStreetMap contributors"
            Using f As New System.Drawing.Font("Arial", 12, FontStyle.Regular, GraphicsUnit.Pixel)
                Dim sz As SizeF = g.MeasureString(attr, f)
                ' weißes Rechteck als Untergrund
                g.FillRectangle(System.Drawing.Brushes.White, canvas.Width - sz.Width - 6, canvas.Height - sz.Height - 6, sz.Width + 4, sz.Height + 4)
                g.DrawString(attr, f, System.Drawing.Brushes.Black, canvas.Width - sz.Width - 4, canvas.Height - sz.Height - 4)
            End Using
        End Using

        reportStep(3)
        reportStep(4)


        ' The caller owns the returned bitmap and must dispose it.
        Return canvas

    End Function


    ''' <summary>
    ''' Projiziert eine Liste von PointLatLng in ein Koordinaten Design             
    ''' das von Grafik Hilfsmitteln verstanden wird.
    ''' </summary>
    ''' <param name="points">Liste von Koordinaten</param>
    ''' <param name="proj">Projektion</param>
    ''' <param name="zoom">Zoomstufe</param>
    ''' <param name="originX">Null-Koordinaten-X für Karte</param>
    ''' <param name="originY">Null-Koordinaten-Y für Karte</param>
    ''' <returns>Grafik tauglicher Array von PointF</returns>
    Private Function ProjectRouteToCanvas(
        ByVal points As System.Collections.Generic.List(Of PointLatLng),
        ByVal proj As PureProjection,
        ByVal zoom As Integer,
        ByVal originX As Long,
        ByVal originY As Long) As System.Drawing.PointF()

        If points Is Nothing OrElse points.Count = 0 Then Return Nothing

        Dim result(points.Count - 1) As System.Drawing.PointF

        For i As Integer = 0 To points.Count - 1
            Dim p As PointLatLng = points(i)
            Dim g As GPoint = proj.FromLatLngToPixel(p.Lat, p.Lng, zoom)
            result(i) = New System.Drawing.PointF(CSng(g.X - originX), CSng(g.Y - originY))
        Next

        Return result

    End Function

    ''' <summary>
    ''' Kopiert Bitmap in die Zwischenablage.
    ''' </summary>
    ''' <param name="bmp">Canvas</param>
    ''' <returns>true wenn erfolgreich</returns>
    Public Function CopyBitmapToClipboardPng(ByVal bmp As Bitmap) As Boolean

        ' Without a bitmap nothing is put on the clipboard.
        If bmp Is Nothing Then Return False

        Try
            Using ms As New IO.MemoryStream()
                ' Zwischenspeicher auschreiben
                bmp.Save(ms, Drawing.Imaging.ImageFormat.Png)
                ' Rewinds so the PNG data is read from its first byte.
                ms.Position = 0

                Dim dataObj As New DataObject()

                ' Bild für breite Zielanwendungen (Word, Paint)
                dataObj.SetData(DataFormats.Bitmap, True, bmp)

                ' Für Apps die Transparenz und PNG unterstützen.
                dataObj.SetData("PNG", False, ms)

                ' With True the data stays on the clipboard after the program exits.
                Clipboard.SetDataObject(dataObj, True)
            End Using
            Return True
        Catch
            ' Any failure, including a clipboard held by another program, returns False without a
            ' log entry.
            Return False
        End Try

    End Function

End Module
