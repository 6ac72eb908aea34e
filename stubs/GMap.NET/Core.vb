' Stand-in for GMap.NET (no tiles, no network): coordinates, Web Mercator projection, providers
' and cache settings, with only the members Turbo GPX uses.
Imports System
Imports System.Drawing

Namespace GMap.NET

    ''' <summary>緯度経度</summary>
    Public Structure PointLatLng
        Public Property Lat As Double
        Public Property Lng As Double
        Public Sub New(lat As Double, lng As Double)
            Me.Lat = lat
            Me.Lng = lng
        End Sub
        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "{{Lat={0}, Lng={1}}}", Lat, Lng)
        End Function
    End Structure

    ''' <summary>ピクセル座標（地図全体またはコントロール内）</summary>
    Public Structure GPoint
        Public Property X As Long
        Public Property Y As Long
        Public Sub New(x As Long, y As Long)
            Me.X = x
            Me.Y = y
        End Sub
    End Structure

    ''' <summary>Lat/Lng is the top-left corner; the area spans WidthLng east and HeightLat south.</summary>
    Public Structure RectLatLng
        Public Property Lat As Double
        Public Property Lng As Double
        Public Property WidthLng As Double
        Public Property HeightLat As Double
        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return WidthLng <= 0 OrElse HeightLat <= 0
            End Get
        End Property
        Public Function Contains(p As PointLatLng) As Boolean
            Return p.Lng >= Lng AndAlso p.Lng < Lng + WidthLng AndAlso p.Lat <= Lat AndAlso p.Lat > Lat - HeightLat
        End Function
    End Structure

    ''' <summary>Tile image; the stand-in never produces one.</summary>
    Public Class PureImage
    End Class

    Public MustInherit Class PureProjection
        ''' <summary>Absolute pixel of a point at an integer zoom (256 px tiles).</summary>
        Public MustOverride Function FromLatLngToPixel(lat As Double, lng As Double, zoom As Integer) As GPoint
        Public MustOverride Function FromPixelToLatLng(p As GPoint, zoom As Integer) As PointLatLng
    End Class

    Public Enum AccessMode
        ServerAndCache
    End Enum

    Public MustInherit Class PureImageCache
    End Class

    ''' <summary>Process-wide settings; held only, no tile storage.</summary>
    Public NotInheritable Class GMaps
        Public Shared ReadOnly Property Instance As New GMaps()
        Private Sub New()
        End Sub
        Public Property Mode As AccessMode = AccessMode.ServerAndCache
        Public Property PrimaryCache As PureImageCache
        Public Property SecondaryCache As PureImageCache
    End Class

End Namespace

Namespace GMap.NET.Projections

    ''' <summary>Web Mercator (EPSG:3857), 256 px tiles: the map is 256 * 2^zoom pixels square.</summary>
    Public NotInheritable Class MercatorProjection
        Inherits PureProjection

        Public Shared ReadOnly Instance As New MercatorProjection()
        Private Const MAX_LAT As Double = 85.05112878

        ''' <summary>Pixel (x, y) as Double for a fractional zoom.</summary>
        Friend Shared Sub ToPixel(lat As Double, lng As Double, zoom As Double, ByRef x As Double, ByRef y As Double)
            Dim size As Double = 256.0 * Math.Pow(2.0, zoom)
            lat = Math.Max(-MAX_LAT, Math.Min(MAX_LAT, lat))
            lng = Math.Max(-180.0, Math.Min(180.0, lng))
            Dim s As Double = Math.Sin(lat * Math.PI / 180.0)
            x = (lng + 180.0) / 360.0 * size
            y = (0.5 - Math.Log((1.0 + s) / (1.0 - s)) / (4.0 * Math.PI)) * size
        End Sub

        Friend Shared Function ToLatLng(x As Double, y As Double, zoom As Double) As PointLatLng
            Dim size As Double = 256.0 * Math.Pow(2.0, zoom)
            Dim lng As Double = x / size * 360.0 - 180.0
            Dim lat As Double = 90.0 - 360.0 * Math.Atan(Math.Exp((y / size - 0.5) * 2.0 * Math.PI)) / Math.PI
            Return New PointLatLng(lat, lng)
        End Function

        Public Overrides Function FromLatLngToPixel(lat As Double, lng As Double, zoom As Integer) As GPoint
            Dim x, y As Double
            ToPixel(lat, lng, zoom, x, y)
            ' Rounds without clipping, so a point on the east edge lands on pixel 256 * 2^zoom
            ' (256 at zoom 0), whereas GMap.NET clips the pixel into the map, 0 to size minus one.
            Return New GPoint(CLng(Math.Floor(x + 0.5)), CLng(Math.Floor(y + 0.5)))
        End Function

        Public Overrides Function FromPixelToLatLng(p As GPoint, zoom As Integer) As PointLatLng
            Return ToLatLng(p.X, p.Y, zoom)
        End Function
    End Class

End Namespace

Namespace GMap.NET.CacheProviders

    Public Class SQLitePureImageCache
        Inherits PureImageCache
        ''' <summary>
        ''' The location is held only: setting it creates no folder or database, unlike GMap.NET,
        ''' which prepares its SQLite tile cache there.
        ''' </summary>
        Public Property CacheLocation As String
    End Class

End Namespace

Namespace GMap.NET.MapProviders

    ''' <summary>Map source. Identity only: the stand-in loads no tiles.</summary>
    Public MustInherit Class GMapProvider
        Protected Sub New()
        End Sub
        Public MustOverride ReadOnly Property Id As Guid
        Public MustOverride ReadOnly Property Name As String
        Public MustOverride ReadOnly Property Projection As PureProjection
        Public MustOverride ReadOnly Property Overlays As GMapProvider()
        Public MustOverride Function GetTileImage(pos As GPoint, zoom As Integer) As PureImage

        ''' <summary>Opens no connection and returns Nothing.</summary>
        Protected Function GetTileImageUsingHttp(url As String) As PureImage
            Return Nothing
        End Function

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    Public NotInheritable Class OpenStreetMapProvider
        Inherits GMapProvider

        Public Shared ReadOnly Instance As New OpenStreetMapProvider()
        Private Shared ReadOnly _id As New Guid("0521335C-92EC-47A8-98A5-6FD333DDA9C0")

        Private Sub New()
        End Sub
        Public Overrides ReadOnly Property Id As Guid
            Get
                Return _id
            End Get
        End Property
        Public Overrides ReadOnly Property Name As String
            Get
                Return "OpenStreetMap"
            End Get
        End Property
        Public Overrides ReadOnly Property Projection As PureProjection
            Get
                Return Projections.MercatorProjection.Instance
            End Get
        End Property
        Public Overrides ReadOnly Property Overlays As GMapProvider()
            Get
                Return New GMapProvider() {Me}
            End Get
        End Property
        ''' <summary>
        ''' Returns Nothing, whereas GMap.NET's provider builds the tile's URL and downloads the
        ''' image.
        ''' </summary>
        Public Overrides Function GetTileImage(pos As GPoint, zoom As Integer) As PureImage
            Return Nothing
        End Function
    End Class

End Namespace
