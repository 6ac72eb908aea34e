Imports GMap.NET
Imports GMap.NET.WindowsForms
Imports Xunit
Imports Turbo_GPX

Public Class MapControlTests

    ' The cursor pin lands on the track point: in view the map keeps its centre, out of view it
    ' recentres on the point, and the control paints the pin there.
    <Fact>
    Public Sub CursorPinIsPlacedOnTrackPoint()
        Dim track As (Double, Double)() = {(35.0, 139.0), (35.001, 139.002), (36.0, 140.0)}
        Using gmc As New GMapControl() With {.Width = 400, .Height = 300, .ShowCenter = False, .BackColor = Color.White},
              pin As New Bitmap(12, 12)
            Using g = Graphics.FromImage(pin)
                g.Clear(Color.Red)
            End Using
            gmc.Zoom = 15
            gmc.Position = New PointLatLng(35.0, 139.0)
            Dim ov As New GMapOverlay("cursor")
            gmc.Overlays.Add(ov)
            Dim cpm As New CursorPinManager(Function() track.Length, Function(i) track(i), Nothing, Nothing, gmc)

            ' In view: at zoom 15, 0.002° east is 46.6 px and 0.001° north at 35° is 28.4 px up.
            cpm.SetCursorMarkerEX(1, ov, pinBitmap:=pin)
            Dim mk = ov.Markers.Single()
            Assert.Same(gmc, mk.Overlay.Control)
            Assert.Equal(New PointLatLng(35.0, 139.0), gmc.Position)
            Dim p = gmc.FromLatLngToLocal(mk.Position)
            Assert.Equal(247L, p.X)
            Assert.Equal(122L, p.Y)

            ' Out of view: the pin replaces the old one and the map centres on it.
            cpm.SetCursorMarkerEX(2, ov, pinBitmap:=pin)
            mk = ov.Markers.Single()
            Assert.Equal(New PointLatLng(36.0, 140.0), gmc.Position)
            Using shot As New Bitmap(400, 300)
                gmc.DrawToBitmap(shot, New Rectangle(0, 0, 400, 300))
                ' Bottom-centre anchor: the 12 px pin stands on the centre point (200, 150).
                Assert.Equal(New Rectangle(194, 138, 12, 12), mk.LocalArea)
                Assert.Equal(Color.Red.ToArgb(), shot.GetPixel(200, 144).ToArgb())
                Assert.Equal(Color.White.ToArgb(), shot.GetPixel(200, 160).ToArgb())
            End Using
        End Using
    End Sub

End Class
