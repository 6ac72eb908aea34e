Imports GMap.NET
Imports GMap.NET.WindowsForms
Imports Xunit
Imports Turbo_GPX

Public Class MapControlTests

    ' The cursor pin lands on the track point, anchored at its bottom centre: in view the map keeps
    ' its centre, out of view it recentres on the point; the new pin replaces the old one.
    <Fact>
    Public Sub CursorPinIsPlacedOnTrackPoint()
        Dim track As (Double, Double)() = {(35.0, 139.0), (35.001, 139.002), (36.0, 140.0)}
        Using gmc As New GMapControl() With {.Width = 400, .Height = 300}, pin As New Bitmap(12, 12)
            gmc.Zoom = 15
            gmc.Position = New PointLatLng(35.0, 139.0)
            Dim ov As New GMapOverlay("cursor")
            gmc.Overlays.Add(ov)
            Dim cpm As New CursorPinManager(Function() track.Length, Function(i) track(i), Nothing, Nothing, gmc)

            cpm.SetCursorMarkerEX(1, ov, pinBitmap:=pin)
            Assert.Equal(New PointLatLng(35.001, 139.002), ov.Markers.Single().Position)
            Assert.Equal(New Point(-6, -12), ov.Markers.Single().Offset)
            Assert.Equal(New PointLatLng(35.0, 139.0), gmc.Position)

            cpm.SetCursorMarkerEX(2, ov, pinBitmap:=pin)
            Assert.Equal(New PointLatLng(36.0, 140.0), ov.Markers.Single().Position)
            Assert.Equal(New PointLatLng(36.0, 140.0), gmc.Position)
        End Using
    End Sub

End Class
