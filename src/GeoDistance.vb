' Spherical-Earth geodesy helpers built on a 6371 km mean radius: they work out the initial
' bearing between two points, project a destination from a start point, bearing and distance, and
' measure great-circle distance with the haversine formula. All angles come in as degrees and are
' converted to radians inside. Every distance overload funnels into the latitude/longitude version
' of GetDistanceMeters, so changing the radius or the formula there changes every result.
Option Strict On
Option Explicit On
Option Infer On

Imports System.Runtime.CompilerServices
Imports GMap.NET

Public Module GeoDistance

    Public Const EARTH_RADIUS_M As Double = 6371000.0
    Public Const EARTH_RADIUS_KM As Double = 6371.0

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Private Function ToRad(deg As Double) As Double
        Return deg * Math.PI / 180.0
    End Function

    Private Function ToDeg(rad As Double) As Double
        Return rad * 180.0 / Math.PI
    End Function

    ''' <summary>
    ''' Wraps a longitude into [-180, 180) for any input from -540 upward, e.g. 190 gives (730 Mod
    ''' 360) - 180 = -170.
    ''' </summary>
    Private Function NormalizeLonDeg(lonDeg As Double) As Double
        Dim x As Double = lonDeg
        x = (x + 540.0) Mod 360.0 - 180.0
        Return x
    End Function

    ' Gisement initial de p1 vers p2, en degrés (0 à 360)
    Public Function GetBearingDeg(p1 As PointLatLng, p2 As PointLatLng) As Double
        Dim lat1 As Double = ToRad(p1.Lat)
        Dim lat2 As Double = ToRad(p2.Lat)
        Dim dLon As Double = ToRad(p2.Lng - p1.Lng)

        Dim y As Double = Math.Sin(dLon) * Math.Cos(lat2)
        Dim x As Double = Math.Cos(lat1) * Math.Sin(lat2) -
                          Math.Sin(lat1) * Math.Cos(lat2) * Math.Cos(dLon)

        Dim bearingRad As Double = Math.Atan2(y, x)
        Dim bearingDeg As Double = ToDeg(bearingRad)
        bearingDeg = (bearingDeg + 360.0) Mod 360.0
        Return bearingDeg
    End Function

    ' Point à distance + gisement depuis p
    Public Function GetDestinationPoint(p As PointLatLng, bearingDeg As Double, distanceMeters As Double) As PointLatLng
        If distanceMeters <= 0 Then
            Return p
        End If

        Dim lat1 As Double = ToRad(p.Lat)
        Dim lon1 As Double = ToRad(p.Lng)
        Dim bearing As Double = ToRad(bearingDeg)
        ' Arc angle in radians subtended at the Earth's centre, e.g. 6371 m gives 0.001.
        Dim angularDistance As Double = distanceMeters / EARTH_RADIUS_M

        Dim sinLat1 As Double = Math.Sin(lat1)
        Dim cosLat1 As Double = Math.Cos(lat1)
        Dim sinAd As Double = Math.Sin(angularDistance)
        Dim cosAd As Double = Math.Cos(angularDistance)

        Dim lat2 As Double =
            Math.Asin(sinLat1 * cosAd +
                      cosLat1 * sinAd * Math.Cos(bearing))

        Dim lon2 As Double =
            lon1 + Math.Atan2(Math.Sin(bearing) * sinAd * cosLat1,
                              cosAd - sinLat1 * Math.Sin(lat2))

        Dim lat2Deg As Double = ToDeg(lat2)
        ' The longitude is wrapped because lon1 plus the Atan2 offset can pass ±180 when the route
        ' crosses the antimeridian.
        Dim lon2Deg As Double = NormalizeLonDeg(ToDeg(lon2))

        Return New PointLatLng(lat2Deg, lon2Deg)
    End Function

    ' Distance haversine, tout en mètres
    Public Function GetDistanceMeters(lat1 As Double, lon1 As Double,
                                      lat2 As Double, lon2 As Double) As Double
        Dim lat1Rad As Double = lat1 * (Math.PI / 180.0)
        Dim lat2Rad As Double = lat2 * (Math.PI / 180.0)

        Dim deltaLat As Double = (lat2 - lat1) * (Math.PI / 180.0)
        Dim deltaLon As Double = (lon2 - lon1) * (Math.PI / 180.0)

        Dim sinDeltaLat2 As Double = Math.Sin(deltaLat * 0.5)
        Dim sinDeltaLon2 As Double = Math.Sin(deltaLon * 0.5)

        Dim a As Double =
            sinDeltaLat2 * sinDeltaLat2 +
            Math.Cos(lat1Rad) * Math.Cos(lat2Rad) *
            sinDeltaLon2 * sinDeltaLon2

        ' Rounding can push a just outside [0, 1] for identical or antipodal points, and then
        ' Sqrt(1 - a) or Sqrt(a) would return NaN.
        If a < 0.0 Then a = 0.0
        If a > 1.0 Then a = 1.0

        ' The Atan2 form keeps precision at both very short and near-antipodal distances.
        Dim c As Double = 2.0 * Math.Atan2(Math.Sqrt(a), Math.Sqrt(1.0 - a))
        Return EARTH_RADIUS_M * c
    End Function

    Public Function GetDistanceKm(lat1 As Double, lon1 As Double,
                                  lat2 As Double, lon2 As Double) As Double
        Return GetDistanceMeters(lat1, lon1, lat2, lon2) / 1000.0
    End Function

    ' Versions pratiques avec PointLatLng
    Public Function GetDistanceMeters(p1 As PointLatLng, p2 As PointLatLng) As Double
        Return GetDistanceMeters(p1.Lat, p1.Lng, p2.Lat, p2.Lng)
    End Function

    Public Function GetDistanceKm(p1 As PointLatLng, p2 As PointLatLng) As Double
        Return GetDistanceMeters(p1, p2) / 1000.0
    End Function

    ' Versions pratiques avec GpxPoint
    Public Function GetDistanceMeters(p1 As GpxPoint, p2 As GpxPoint) As Double
        Return GetDistanceMeters(p1.Latitude, p1.Longitude, p2.Latitude, p2.Longitude)
    End Function

    Public Function GetDistanceKm(p1 As GpxPoint, p2 As GpxPoint) As Double
        Return GetDistanceMeters(p1, p2) / 1000.0
    End Function

End Module
