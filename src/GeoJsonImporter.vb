' Reads a GeoJSON file from disk, checks that it is a FeatureCollection, and turns its Point and
' LineString features into a JObject with StartPoint, Items and EndPoint arrays. ImportGeoJson
' drives the whole path: LoadGeoJson checks the path, size and root shape, ParseFeatures turns
' each array entry into a T_GEOJSON_FEATURE and tallies unsupported and invalid entries into the
' shared result, GeoJsonImportRailway or GeoJsonImportDefault builds T_GEOJSON_IMPORT_DATA, and
' BuildAppJson flattens that into numbered rows. Failures come back as a result with Success False
' and an ErrorMessage rather than as exceptions. Progress reporting, once begun, is ended in a
' Finally block.
Imports System.Globalization
Imports System.IO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Module GeoJsonImporter
    ''' <summary>
    ''' ParseFeature starts every feature at FEATURE_INVALID and moves it to VALID or UNSUPPORTED
    ''' only when its checks succeed.
    ''' </summary>
    Public Enum E_GEOJSON_FEATURE_STATUS
        FEATURE_VALID
        FEATURE_UNSUPPORTED
        FEATURE_INVALID
    End Enum

    ''' <summary>
    ''' Only Point and LineString produce coordinates; the five known multi or polygon names map to
    ''' GEOMETRY_UNSUPPORTED, and anything else stays GEOMETRY_INVALID.
    ''' </summary>
    Public Enum E_GEOJSON_GEOMETRY_TYPE
        GEOMETRY_INVALID
        GEOMETRY_POINT
        GEOMETRY_LINESTRING
        GEOMETRY_UNSUPPORTED
    End Enum

    Public Enum E_GEOJSON_IMPORT_MODE
        IMPORT_MODE_DEFAULT
        IMPORT_MODE_RAILWAY
    End Enum

    ''' <summary>
    ''' Holds one position after parsing; Elev is 0 when the source position has only two values.
    ''' </summary>
    Public Structure T_GEOJSON_COORDINATE
        Dim Lat As Double
        Dim Lng As Double
        Dim Elev As Double
    End Structure

    ''' <summary>
    ''' One entry of the features array, kept even when invalid so that Index always equals its
    ''' position in the source array.
    ''' </summary>
    Public Class T_GEOJSON_FEATURE
        Public Index As Integer
        Public GeometryType As E_GEOJSON_GEOMETRY_TYPE
        Public GeometryName As String = ""
        Public Status As E_GEOJSON_FEATURE_STATUS
        Public Coordinates As List(Of T_GEOJSON_COORDINATE) = New List(Of T_GEOJSON_COORDINATE)()
        Public Properties As JObject = New JObject()
        Public InvalidReason As String = ""

        ''' <summary>
        ''' Missing keys and JSON null both give an empty string; string tokens come back without
        ''' quotes, while numbers, booleans, objects and arrays come back as their token text, so a
        ''' property value of 123 yields "123".
        ''' </summary>
        Public Function GetPropertyText(key As String) As String
            If Properties Is Nothing Then Return ""

            Dim token As JToken = Properties(key)
            If token Is Nothing OrElse token.Type = JTokenType.Null Then Return ""
            If token.Type = JTokenType.String Then Return CType(token, String)
            Return token.ToString()
        End Function
    End Class

    Public Class T_GEOJSON_IMPORT_POINT
        Public Lat As Double
        Public Lng As Double
        Public Elev As Double
        Public Label As String = ""
        Public Description As String = ""
    End Class

    Public Class T_GEOJSON_IMPORT_ITEM
        Public FeatureIndex As Integer
        Public GeometryType As E_GEOJSON_GEOMETRY_TYPE
        Public Points As List(Of T_GEOJSON_IMPORT_POINT) = New List(Of T_GEOJSON_IMPORT_POINT)()
    End Class

    ''' <summary>
    ''' HeaderLabel and FooterLabel become the label text of the single StartPoint and EndPoint rows
    ''' built by BuildAppJson.
    ''' </summary>
    Public Class T_GEOJSON_IMPORT_DATA
        Public Items As List(Of T_GEOJSON_IMPORT_ITEM) = New List(Of T_GEOJSON_IMPORT_ITEM)()
        Public HeaderLabel As String = "Start"
        Public FooterLabel As String = "End"
        Public StationCount As Integer = 0
    End Class

    ''' <summary>
    ''' Filled in stages by ImportGeoJson and ParseFeatures; the counters stay meaningful even when
    ''' Success is False, since BuildNoImportDataMessage reads them.
    ''' </summary>
    Public Class T_GEOJSON_IMPORT_RESULT
        Public Success As Boolean = False
        Public Mode As E_GEOJSON_IMPORT_MODE = E_GEOJSON_IMPORT_MODE.IMPORT_MODE_DEFAULT
        Public AppJson As Newtonsoft.Json.Linq.JObject = Nothing
        Public ImportedPointCount As Integer = 0
        Public StationCount As Integer = 0
        Public UnsupportedFeatureCount As Integer = 0
        Public InvalidFeatureCount As Integer = 0
        ''' <summary>
        ''' The case-insensitive comparer makes "Polygon" and "polygon" share one counter, keyed by
        ''' the first spelling seen.
        ''' </summary>
        Public UnsupportedGeometry As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Public ErrorMessage As String = ""
    End Class

    Public Enum TrimMode
        None = 0
        ByStations = 1
    End Enum

    Public Enum WriteMode
        None = 0
        Label = 1
        Desc = 2
    End Enum

    ''' <summary>
    ''' Passed only to the railway import path; the default path never receives it.
    ''' </summary>
    Public Const DEFAULT_SNAP_DIST_M As Integer = 50
    Public Const DEFAULT_MAX_FILE_KB As Long = 4096
    ''' <summary>
    ''' trimMode and SnapDistanceM reach only the railway import, while WriteMode reaches both
    ''' import paths, and MaxFileKB can only lower the size cap in LoadGeoJson.
    ''' </summary>
    Public Function ImportGeoJson(
                                geoJsonPath As String,
                                Optional trimMode As TrimMode = TrimMode.None,
                                Optional SnapDistanceM As Double = DEFAULT_SNAP_DIST_M,
                                Optional WriteMode As WriteMode = WriteMode.None,
                                Optional MaxFileKB As Long = DEFAULT_MAX_FILE_KB
                                ) As T_GEOJSON_IMPORT_RESULT

        Dim result As New T_GEOJSON_IMPORT_RESULT()
        Dim phase As String = "Import GeoJson ..."
        Dim progressStarted As Boolean = False

        Try
            ' The flag is set only after PROGRESS_BEGIN returns, so the Finally block calls
            ' PROGRESS_END only for a progress run that actually began, including on the early
            ' Return paths.
            ProgressHub.PROGRESS_BEGIN(phase, False, "MAP", False)
            progressStarted = True

            Dim geoJson As Newtonsoft.Json.Linq.JObject = Nothing
            Dim loadError As String = ""
            If Not LoadGeoJson(geoJsonPath, MaxFileKB, geoJson, loadError) Then
                result.ErrorMessage = loadError
                Return result
            End If

            ProgressHub.PROGRESS_UPDATE(10, phase, False, "MAP", False)

            ' ParseFeatures writes UnsupportedFeatureCount, InvalidFeatureCount and
            ' UnsupportedGeometry straight into result, which the no-data message below relies on.
            Dim features As List(Of T_GEOJSON_FEATURE) = ParseFeatures(geoJson, result)
            ProgressHub.PROGRESS_UPDATE(30, phase, False, "MAP", False)

            Dim importData As T_GEOJSON_IMPORT_DATA
            ' The mode decision is made on the full list, including invalid and unsupported
            ' features, and Mode is recorded before the import runs.
            If GeoJsonImportRailway.IsRailwayData(features) Then
                result.Mode = E_GEOJSON_IMPORT_MODE.IMPORT_MODE_RAILWAY
                importData = GeoJsonImportRailway.ImportFeatures(features, trimMode, SnapDistanceM, WriteMode)
            Else
                result.Mode = E_GEOJSON_IMPORT_MODE.IMPORT_MODE_DEFAULT
                importData = GeoJsonImportDefault.ImportFeatures(features, WriteMode)
            End If
            ProgressHub.PROGRESS_UPDATE(70, phase, False, "MAP", False)

            result.ImportedPointCount = CountImportPoints(importData)
            result.StationCount = importData.StationCount

            ' A file whose features all fail or are unsupported ends here with a summary message
            ' instead of an empty AppJson.
            If result.ImportedPointCount = 0 Then
                result.ErrorMessage = BuildNoImportDataMessage(result)
                Return result
            End If

            result.AppJson = BuildAppJson(importData)
            If result.AppJson Is Nothing Then
                result.ErrorMessage = "Failed to create import data."
                Return result
            End If

            ProgressHub.PROGRESS_UPDATE(90, phase, False, "MAP", False)
            result.Success = True
            Return result
        Catch ex As Exception
            result.Success = False
            result.AppJson = Nothing
            result.ErrorMessage = "Failed to import GeoJSON."
            CM.DebOut($"[IMP][GEO][ERR][{ex.GetType().Name}][{ex.Message}]", CM.LVL_DEBUG)
            Return result
        Finally
            If progressStarted Then
                ProgressHub.PROGRESS_END(phase, False, "MAP", False)
            End If
        End Try
    End Function

    Public Function GetImportModeText(mode As E_GEOJSON_IMPORT_MODE) As String
        If mode = E_GEOJSON_IMPORT_MODE.IMPORT_MODE_RAILWAY Then Return "Railway"
        Return "Default"
    End Function

    ''' <summary>
    ''' root and errorMessage are reset first so a False return never leaves a value from an earlier
    ''' call in the caller's variables.
    ''' </summary>
    Private Function LoadGeoJson(geoJsonPath As String, MaxFileKB As Long, ByRef root As Newtonsoft.Json.Linq.JObject, ByRef errorMessage As String) As Boolean
        root = Nothing
        errorMessage = ""

        If String.IsNullOrWhiteSpace(geoJsonPath) Then
            errorMessage = "GeoJSON file path is empty."
            Return False
        End If

        If Not File.Exists(geoJsonPath) Then
            errorMessage = "GeoJSON file was not found."
            Return False
        End If

        Try
            Dim maxKb As Long = DEFAULT_MAX_FILE_KB
            ' The cap is the smaller of the two limits: MaxFileKB 100 gives 100 KB, while 8192, 0
            ' or a negative value all leave 4096 KB.
            If MaxFileKB > 0 AndAlso MaxFileKB < maxKb Then maxKb = MaxFileKB

            Dim fi As New FileInfo(geoJsonPath)
            ' Checking the length before reading keeps oversized files out of memory; 4096 KB
            ' allows at most 4,194,304 bytes, and a zero-byte file is rejected here.
            If fi.Length <= 0 OrElse fi.Length > maxKb * 1024 Then
                errorMessage = $"GeoJSON file is empty or too large.{vbCrLf}Max: {maxKb} KB"
                Return False
            End If

            Dim jsonText As String = File.ReadAllText(geoJsonPath)
            ' Catches a file with a nonzero size that holds only whitespace.
            If String.IsNullOrWhiteSpace(jsonText) Then
                errorMessage = "GeoJSON file is empty."
                Return False
            End If

            Dim token As JToken = JToken.Parse(jsonText)
            ' A valid JSON array or scalar at the root parses fine but fails this cast, giving the
            ' root-object message rather than a format error.
            root = TryCast(token, JObject)
            If root Is Nothing Then
                errorMessage = "Invalid GeoJSON root object."
                Return False
            End If
        Catch ex As System.IO.IOException
            errorMessage = "Failed to read GeoJSON file."
            CM.DebOut($"[IMP][GEO][IO][{ex.Message}]", CM.LVL_DEBUG)
            Return False
        Catch ex As System.UnauthorizedAccessException
            errorMessage = "Failed to read GeoJSON file."
            CM.DebOut($"[IMP][GEO][AUTH][{ex.Message}]", CM.LVL_DEBUG)
            Return False
        Catch ex As Newtonsoft.Json.JsonException
            errorMessage = "Invalid GeoJSON format."
            CM.DebOut($"[IMP][GEO][JSON][{ex.Message}]", CM.LVL_DEBUG)
            Return False
        End Try

        ' Only the root is checked here; an empty features array still passes and later yields the
        ' no-data message.
        Dim typeToken As JToken = root("type")
        If typeToken Is Nothing OrElse typeToken.Type <> JTokenType.String Then
            errorMessage = "GeoJSON FeatureCollection was not found."
            Return False
        End If

        If String.Compare(CStr(typeToken), "FeatureCollection", StringComparison.OrdinalIgnoreCase) <> 0 Then
            errorMessage = "GeoJSON FeatureCollection was not found."
            Return False
        End If

        Dim featuresToken As JToken = root("features")
        If featuresToken Is Nothing OrElse featuresToken.Type <> JTokenType.Array Then
            errorMessage = "GeoJSON features were not found."
            Return False
        End If

        Return True
    End Function

    Private Function ParseFeatures(root As Newtonsoft.Json.Linq.JObject, result As T_GEOJSON_IMPORT_RESULT) As List(Of T_GEOJSON_FEATURE)
        Dim features As New List(Of T_GEOJSON_FEATURE)()
        ' LoadGeoJson has already confirmed features is an array, so the Nothing branch only
        ' guards direct calls.
        Dim featuresToken As JArray = TryCast(root("features"), JArray)
        If featuresToken Is Nothing Then Return features

        For i As Integer = 0 To featuresToken.Count - 1
            Dim feature As T_GEOJSON_FEATURE = ParseFeature(featuresToken(i), i)
            features.Add(feature)

            ' Valid features add to no counter here; their points are counted later from the
            ' import data.
            If feature.Status = E_GEOJSON_FEATURE_STATUS.FEATURE_UNSUPPORTED Then
                result.UnsupportedFeatureCount += 1
                AddUnsupportedGeometry(result.UnsupportedGeometry, feature.GeometryName)
            ElseIf feature.Status = E_GEOJSON_FEATURE_STATUS.FEATURE_INVALID Then
                result.InvalidFeatureCount += 1
            End If
        Next

        Return features
    End Function

    Private Function ParseFeature(featureToken As JToken, index As Integer) As T_GEOJSON_FEATURE
        Dim feature As New T_GEOJSON_FEATURE()
        feature.Index = index
        feature.Status = E_GEOJSON_FEATURE_STATUS.FEATURE_INVALID
        feature.GeometryType = E_GEOJSON_GEOMETRY_TYPE.GEOMETRY_INVALID

        Dim featureObj As Newtonsoft.Json.Linq.JObject = TryCast(featureToken, Newtonsoft.Json.Linq.JObject)
        If featureObj Is Nothing Then
            feature.InvalidReason = "Feature is not an object"
            Return feature
        End If

        Dim typeToken As JToken = featureObj("type")
        If typeToken Is Nothing OrElse typeToken.Type <> JTokenType.String Then
            feature.InvalidReason = "Feature type is missing"
            Return feature
        End If

        ' The type match ignores case, so "feature" is accepted as well as "Feature".
        If String.Compare(CStr(typeToken), "Feature", StringComparison.OrdinalIgnoreCase) <> 0 Then
            feature.InvalidReason = "Feature type is invalid"
            Return feature
        End If

        Dim propertiesToken As JToken = featureObj("properties")
        ' A missing or null properties member becomes an empty object so GetPropertyText can be
        ' called on every feature, but a non-object value such as an array makes the feature
        ' invalid.
        If propertiesToken Is Nothing OrElse propertiesToken.Type = JTokenType.Null Then
            feature.Properties = New JObject()
        Else
            Dim properties As JObject = TryCast(propertiesToken, JObject)
            If properties Is Nothing Then
                feature.InvalidReason = "Feature properties is invalid"
                Return feature
            End If

            feature.Properties = properties
        End If

        ' A geometry that is null, missing or not an object fails this cast and marks the feature
        ' invalid, not unsupported.
        Dim geometryObj As Newtonsoft.Json.Linq.JObject = TryCast(featureObj("geometry"), Newtonsoft.Json.Linq.JObject)
        If geometryObj Is Nothing Then
            feature.InvalidReason = "Feature geometry is missing"
            Return feature
        End If

        Dim geoTypeToken As JToken = geometryObj("type")
        If geoTypeToken Is Nothing OrElse geoTypeToken.Type <> JTokenType.String Then
            feature.InvalidReason = "Geometry type is missing"
            Return feature
        End If

        ' GeometryName keeps the source spelling, which is what appears in the unsupported
        ' geometry summary.
        feature.GeometryName = CStr(geoTypeToken)

        If String.Compare(feature.GeometryName, "Point", StringComparison.OrdinalIgnoreCase) = 0 Then
            feature.GeometryType = E_GEOJSON_GEOMETRY_TYPE.GEOMETRY_POINT
            ' Valid coordinates jump to the shared Valid label, the only place where Status
            ' becomes FEATURE_VALID.
            If ParsePointCoordinates(geometryObj("coordinates"), feature.Coordinates) Then
                GoTo Valid
            End If

            feature.InvalidReason = "Point coordinates is invalid"
            Return feature
        End If

        If String.Compare(feature.GeometryName, "LineString", StringComparison.OrdinalIgnoreCase) = 0 Then
            feature.GeometryType = E_GEOJSON_GEOMETRY_TYPE.GEOMETRY_LINESTRING

            If ParseLineStringCoordinates(geometryObj("coordinates"), feature.Coordinates) Then
                GoTo Valid
            End If

            feature.InvalidReason = "LineString coordinates is invalid"
            Return feature
        End If

        ' Known but unhandled types are counted separately from invalid ones, which changes the
        ' first line of the no-data message.
        If IsUnsupportedGeometry(feature.GeometryName) Then
            feature.GeometryType = E_GEOJSON_GEOMETRY_TYPE.GEOMETRY_UNSUPPORTED
            feature.Status = E_GEOJSON_FEATURE_STATUS.FEATURE_UNSUPPORTED
            Return feature
        End If

        'unknown geometry type, treat as invalid
        feature.GeometryType = E_GEOJSON_GEOMETRY_TYPE.GEOMETRY_INVALID
        ' Names outside the seven known types, such as a misspelled "Pointt", land here and count
        ' as invalid.
        feature.Status = E_GEOJSON_FEATURE_STATUS.FEATURE_INVALID
        feature.InvalidReason = "Geometry type is invalid"
        Return feature

Valid:
        feature.Status = E_GEOJSON_FEATURE_STATUS.FEATURE_VALID
        Return feature
    End Function

    ''' <summary>
    ''' The comparisons ignore case, matching how Point and LineString are recognised in
    ''' ParseFeature.
    ''' </summary>
    Private Function IsUnsupportedGeometry(geometryName As String) As Boolean
        If String.Compare(geometryName, "MultiPoint", StringComparison.OrdinalIgnoreCase) = 0 Then Return True
        If String.Compare(geometryName, "MultiLineString", StringComparison.OrdinalIgnoreCase) = 0 Then Return True
        If String.Compare(geometryName, "Polygon", StringComparison.OrdinalIgnoreCase) = 0 Then Return True
        If String.Compare(geometryName, "MultiPolygon", StringComparison.OrdinalIgnoreCase) = 0 Then Return True
        If String.Compare(geometryName, "GeometryCollection", StringComparison.OrdinalIgnoreCase) = 0 Then Return True

        Return False
    End Function

    Private Function ParsePointCoordinates(coordinatesToken As JToken, coordinates As List(Of T_GEOJSON_COORDINATE)) As Boolean
        Dim coord As T_GEOJSON_COORDINATE

        If Not TryParseCoordinate(coordinatesToken, coord) Then Return False

        coordinates.Add(coord)
        Return True
    End Function

    ''' <summary>
    ''' A LineString needs at least two positions, and one bad position rejects the whole line.
    ''' </summary>
    Private Function ParseLineStringCoordinates(coordinatesToken As JToken, coordinates As List(Of T_GEOJSON_COORDINATE)) As Boolean
        Dim coordinatesArray As JArray = TryCast(coordinatesToken, JArray)
        If coordinatesArray Is Nothing OrElse coordinatesArray.Count < 2 Then Return False

        For Each item In coordinatesArray
            Dim coord As T_GEOJSON_COORDINATE
            If Not TryParseCoordinate(item, coord) Then
                ' Clearing removes the positions already added, so a rejected feature never
                ' carries a partial line.
                coordinates.Clear()
                Return False
            End If

            coordinates.Add(coord)
        Next

        Return True
    End Function

    ''' <summary>
    ''' GeoJSON order is longitude then latitude, so index 0 is read as lng and index 1 as lat;
    ''' values past the third are ignored.
    ''' </summary>
    Private Function TryParseCoordinate(coordToken As JToken, ByRef coord As T_GEOJSON_COORDINATE) As Boolean
        Dim coordArray As JArray = TryCast(coordToken, JArray)
        If coordArray Is Nothing OrElse coordArray.Count < 2 Then Return False

        Dim lng As Double
        Dim lat As Double
        Dim elev As Double = 0.0R

        If Not TryGetJsonDouble(coordArray(0), lng) Then Return False
        If Not TryGetJsonDouble(coordArray(1), lat) Then Return False
        ' Range checks run after parsing: [200, 10] fails on longitude and [10, 95] fails on
        ' latitude, while the bounds ±180 and ±90 themselves are accepted.
        If lng < -180.0R OrElse lng > 180.0R Then Return False
        If lat < -90.0R OrElse lat > 90.0R Then Return False
        ' A third value is optional, but if present it must be numeric, so [1, 2, "x"] rejects the
        ' whole position.
        If coordArray.Count >= 3 AndAlso Not TryGetJsonDouble(coordArray(2), elev) Then Return False

        coord.Lng = lng
        coord.Lat = lat
        coord.Elev = elev
        Return True
    End Function

    ''' <summary>
    ''' Only JSON number tokens are accepted; a numeric string such as "12.5" is refused rather than
    ''' converted.
    ''' </summary>
    Private Function TryGetJsonDouble(token As JToken, ByRef value As Double) As Boolean
        value = 0.0R
        If token Is Nothing Then Return False
        If token.Type <> JTokenType.Integer AndAlso token.Type <> JTokenType.Float Then Return False

        Try
            Dim tokenValue As JValue = TryCast(token, JValue)
            If tokenValue Is Nothing OrElse tokenValue.Value Is Nothing Then Return False
            ' The invariant culture keeps the decimal separator from depending on the machine's
            ' locale, and any conversion exception becomes a False return.
            value = Convert.ToDouble(tokenValue.Value, CultureInfo.InvariantCulture)
        Catch ex As System.Exception
            Return False
        End Try

        ' NaN and infinity are refused so they cannot get past the range checks in
        ' TryParseCoordinate.
        If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then Return False

        Return True
    End Function

    Private Sub AddUnsupportedGeometry(target As Dictionary(Of String, Integer), geometryName As String)
        Dim name As String = geometryName
        If String.IsNullOrWhiteSpace(name) Then name = "Unknown"

        ' The lookup uses the dictionary's own comparer, which for the result's dictionary ignores
        ' case.
        If target.ContainsKey(name) Then
            target(name) += 1
        Else
            target.Add(name, 1)
        End If
    End Sub

    ''' <summary>
    ''' Sums points across all items; a Nothing import gives 0, which ImportGeoJson treats as no
    ''' importable data.
    ''' </summary>
    Private Function CountImportPoints(importData As T_GEOJSON_IMPORT_DATA) As Integer
        If importData Is Nothing Then Return 0

        Dim count As Integer = 0
        For Each item In importData.Items
            count += item.Points.Count
        Next

        Return count
    End Function

    Private Function BuildNoImportDataMessage(result As T_GEOJSON_IMPORT_RESULT) As String
        Dim lines As New List(Of String)()

        ' The "no supported" wording is used only when every rejected feature was unsupported and
        ' none invalid, for example 3 unsupported and 0 invalid.
        If result.UnsupportedFeatureCount > 0 AndAlso result.InvalidFeatureCount = 0 Then
            lines.Add("No supported GeoJSON features were found.")
        Else
            lines.Add("No importable GeoJSON points were found.")
        End If

        If result.UnsupportedFeatureCount > 0 Then
            lines.Add($"Unsupported features: {result.UnsupportedFeatureCount}")
        End If

        If result.UnsupportedGeometry.Count > 0 Then
            Dim parts As New List(Of String)()
            ' Names are sorted for stable output: counts of Polygon 2 and MultiPoint 1 give
            ' "Unsupported geometry: MultiPoint(1), Polygon(2)".
            Dim names As New List(Of String)(result.UnsupportedGeometry.Keys)
            names.Sort(StringComparer.OrdinalIgnoreCase)
            For Each name In names
                parts.Add($"{name}({result.UnsupportedGeometry(name)})")
            Next
            lines.Add($"Unsupported geometry: {String.Join(", ", parts)}")
        End If

        If result.InvalidFeatureCount > 0 Then
            lines.Add($"Invalid features: {result.InvalidFeatureCount}")
        End If

        Return String.Join(Environment.NewLine, lines)
    End Function

    Private Function BuildAppJson(importData As T_GEOJSON_IMPORT_DATA) As Newtonsoft.Json.Linq.JObject
        If importData Is Nothing Then Return Nothing

        Dim itemsToken As New JArray()
        ' Row numbers run from 1 across all items without restarting, so items holding 2 and 3
        ' points give rows numbered 1 to 5.
        Dim no As Integer = 1
        Dim firstPoint As T_GEOJSON_IMPORT_POINT = Nothing
        Dim lastPoint As T_GEOJSON_IMPORT_POINT = Nothing

        For Each item In importData.Items
            For Each p In item.Points
                ' firstPoint is the first point of the first item with any points, and lastPoint
                ' ends as the last point of the last such item.
                If firstPoint Is Nothing Then firstPoint = p
                lastPoint = p
                itemsToken.Add(BuildItemRow(p, no))
                no += 1
            Next
        Next

        ' With no points at all there is nothing for the start and end rows, so Nothing is
        ' returned and ImportGeoJson reports a failure.
        If firstPoint Is Nothing OrElse lastPoint Is Nothing Then Return Nothing

        Dim startToken As New JArray()
        Dim endToken As New JArray()
        ' The start and end rows repeat the first and last points' coordinates with row number 0
        ' and the header or footer label.
        startToken.Add(BuildHeaderFooterRow(firstPoint, importData.HeaderLabel))
        endToken.Add(BuildHeaderFooterRow(lastPoint, importData.FooterLabel))

        Return New Newtonsoft.Json.Linq.JObject From {
            {"Version", 1},
            {"StartPoint", startToken},
            {"Items", itemsToken},
            {"EndPoint", endToken}
        }
    End Function

    ''' <summary>
    ''' Only position, elevation, label and description come from the point; speed, distance, gap
    ''' and slope are 0, heading is empty and the time is a fixed placeholder.
    ''' </summary>
    Private Function BuildItemRow(p As T_GEOJSON_IMPORT_POINT, no As Integer) As JObject
        Return New JObject From {
            {ColName(LVW_NO), no},
            {ColName(LVW_TIME), IsoMinUtc()},
            {ColName(LVW_LATI), Math.Round(p.Lat, 10)},
            {ColName(LVW_LONG), Math.Round(p.Lng, 10)},
            {ColName(LVW_ELEV), p.Elev},
            {ColName(LVW_SPED), 0.0},
            {ColName(LVW_DIST), 0.0},
            {ColName(LVW_DGAP), 0.0},
            {ColName(LVW_SLOP), 0.0},
            {ColName(LVW_HEAD), ""},
            {ColName(LVW_LABL), p.Label},
            {ColName(LVW_DESC), p.Description}
        }
    End Function

    ''' <summary>
    ''' Same layout as BuildItemRow, except the row number is always 0, the label comes from the
    ''' caller and the description is empty.
    ''' </summary>
    Private Function BuildHeaderFooterRow(p As T_GEOJSON_IMPORT_POINT, labelText As String) As JObject
        Return New JObject From {
            {ColName(LVW_NO), 0},
            {ColName(LVW_TIME), IsoMinUtc()},
            {ColName(LVW_LATI), Math.Round(p.Lat, 10)},
            {ColName(LVW_LONG), Math.Round(p.Lng, 10)},
            {ColName(LVW_ELEV), p.Elev},
            {ColName(LVW_SPED), 0.0},
            {ColName(LVW_DIST), 0.0},
            {ColName(LVW_DGAP), 0.0},
            {ColName(LVW_SLOP), 0.0},
            {ColName(LVW_HEAD), ""},
            {ColName(LVW_LABL), labelText},
            {ColName(LVW_DESC), ""}
        }
    End Function

    ''' <summary>
    ''' Every row gets this fixed UTC timestamp at the earliest DateTime value, since GeoJSON
    ''' positions carry no time.
    ''' </summary>
    Private Function IsoMinUtc() As String
        Return "0001-01-01T00:00:00Z"
    End Function
End Module
