' Turns a set of GeoJSON features into one railway polyline with station names attached to its
' points. ImportFeatures gathers the valid rail and subway LineStrings, stitches them greedily
' into one route starting from the longest, and can trim that route to the span between the
' outermost stations that snap to it. Each station Point is then snapped to its nearest vertex of
' the final route within SnapDistanceM. Depending on WriteMode, the snapped names go into point
' labels or descriptions, and the names at the first and last points become the header and footer
' labels. IsRailwayData separately reports whether the features contain at least one railway line
' and one station.
Option Strict On
Option Explicit On
Imports Turbo_GPX.GeoJsonImporter

Public Module GeoJsonImportRailway
    ''' <summary>
    ''' A station read from a Point feature; Lat and Lng come from its first coordinate, and Name
    ''' may stay empty when no name tag is present.
    ''' </summary>
    Private Class T_RAILWAY_STATION
        Public Name As String = ""
        Public OsmId As String = ""
        Public Lat As Double
        Public Lng As Double
    End Class

    ''' <summary>
    ''' Ignores feature Status, so it can return True even when the later extraction drops every
    ''' line as invalid; an empty list returns False.
    ''' </summary>
    Public Function IsRailwayData(features As List(Of GeoJsonImporter.T_GEOJSON_FEATURE)) As Boolean
        Dim hasLine As Boolean = False
        Dim hasStation As Boolean = False

        For Each feature In features
            If Not hasLine AndAlso IsRailwayLineFeature(feature) Then
                hasLine = True
            End If

            If Not hasStation AndAlso IsStationFeature(feature) Then
                hasStation = True
            End If

            ' Stops scanning once both kinds have been seen, because neither flag can change back.
            If hasLine AndAlso hasStation Then Exit For
        Next

        Return hasLine AndAlso hasStation
    End Function

    Public Function ImportFeatures(
            features As List(Of GeoJsonImporter.T_GEOJSON_FEATURE),
            trimMode As GeoJsonImporter.TrimMode,
            SnapDistanceM As Double,
            WriteMode As GeoJsonImporter.WriteMode) As GeoJsonImporter.T_GEOJSON_IMPORT_DATA

        Dim result As New GeoJsonImporter.T_GEOJSON_IMPORT_DATA()
        Dim lines As List(Of List(Of GeoJsonImporter.T_GEOJSON_COORDINATE)) = ExtractRailwayLines(features)
        Dim route As List(Of GeoJsonImporter.T_GEOJSON_COORDINATE) = BuildRailwayRoute(lines)
        ' With no usable railway line the result has no items, and no header, footer or station
        ' count is set.
        If route.Count = 0 Then Return result

        Dim stationList As List(Of T_RAILWAY_STATION) = ExtractRailwayStations(features)
        Dim startIdx As Integer = 0
        Dim endIdx As Integer = route.Count - 1

        If trimMode = GeoJsonImporter.TrimMode.ByStations Then
            ' If fewer than two distinct vertices lie within snapping distance of a station, the
            ' whole stitched route is kept.
            If Not TryDecideTrimRangeByStations(stationList, route, SnapDistanceM, startIdx, endIdx) Then
                startIdx = 0
                endIdx = route.Count - 1
            End If
        End If

        ' Indices are relative to the trimmed list, so stations are snapped again rather than
        ' reusing indices from the trim step; with a 100-point route and stations at 10 and 80,
        ' trimmed holds 71 points and the second station lands on index 70. Stations outside the
        ' trimmed span snap to the nearest end if they are still within distance.
        Dim trimmed As List(Of GeoJsonImporter.T_GEOJSON_COORDINATE) = route.GetRange(startIdx, endIdx - startIdx + 1)
        Dim stationMap As Dictionary(Of Integer, List(Of T_RAILWAY_STATION)) = BuildStationIndexMap(stationList, trimmed, SnapDistanceM)

        Dim item As New GeoJsonImporter.T_GEOJSON_IMPORT_ITEM()
        ' All stitched lines end up in this one item, so FeatureIndex is 0 whatever features
        ' supplied them.
        item.FeatureIndex = 0
        item.GeometryType = GeoJsonImporter.E_GEOJSON_GEOMETRY_TYPE.GEOMETRY_LINESTRING

        For i = 0 To trimmed.Count - 1
            Dim pt As New GeoJsonImporter.T_GEOJSON_IMPORT_POINT()
            pt.Lat = trimmed(i).Lat
            pt.Lng = trimmed(i).Lng
            pt.Elev = trimmed(i).Elev

            ' Several stations on the same vertex become one text joined with " | ".
            If WriteMode <> GeoJsonImporter.WriteMode.None AndAlso stationMap.ContainsKey(i) Then
                Dim stationLabel = JoinStationNames(stationMap(i))
                If WriteMode = GeoJsonImporter.WriteMode.Label Then
                    pt.Label = AppendText(pt.Label, stationLabel)
                ElseIf WriteMode = GeoJsonImporter.WriteMode.Desc Then
                    pt.Description = AppendText(pt.Description, stationLabel)
                End If
            End If

            item.Points.Add(pt)
        Next

        result.Items.Add(item)
        ' Counts every snapped station entry, including several stations on one vertex and
        ' repeated names, so it can be larger than the number of distinct labels.
        result.StationCount = CountMappedStations(stationMap)

        ' Header and footer labels come from the first and last trimmed points, and they are set
        ' even when WriteMode is None.
        If stationMap.ContainsKey(0) Then
            result.HeaderLabel = AppendText(result.HeaderLabel, JoinStationNames(stationMap(0)))
        End If

        ' When trimmed holds a single point, index 0 is both the first and last point, so header
        ' and footer get the same names.
        If stationMap.ContainsKey(trimmed.Count - 1) Then
            result.FooterLabel = AppendText(result.FooterLabel, JoinStationNames(stationMap(trimmed.Count - 1)))
        End If

        CM.DebOut($"[IMP][GEO][RAIL][TRIM:{trimMode}][DIST:{SnapDistanceM}][WRITE:{WriteMode}][START:{result.HeaderLabel}][END:{result.FooterLabel}]", CM.LVL_DEBUG) '2^30

        Return result

    End Function

    ''' <summary>
    ''' Accepts only LineStrings tagged railway=rail or railway=subway, compared case-insensitively;
    ''' any other value, or a missing one, gives False.
    ''' </summary>
    Private Function IsRailwayLineFeature(feature As GeoJsonImporter.T_GEOJSON_FEATURE) As Boolean
        If feature.GeometryType <> GeoJsonImporter.E_GEOJSON_GEOMETRY_TYPE.GEOMETRY_LINESTRING Then Return False
        Dim railway = feature.GetPropertyText("railway")

        If String.Compare(railway, "rail", StringComparison.OrdinalIgnoreCase) = 0 Then
            Return True
        ElseIf String.Compare(railway, "subway", StringComparison.OrdinalIgnoreCase) = 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Accepts only Points, matching any of four tag values: railway station or halt, or
    ''' public_transport station or stop_position.
    ''' </summary>
    Private Function IsStationFeature(feature As GeoJsonImporter.T_GEOJSON_FEATURE) As Boolean
        If feature.GeometryType <> GeoJsonImporter.E_GEOJSON_GEOMETRY_TYPE.GEOMETRY_POINT Then Return False

        Dim railway = feature.GetPropertyText("railway")
        Dim publicTransport = feature.GetPropertyText("public_transport")

        If String.Compare(railway, "station", StringComparison.OrdinalIgnoreCase) = 0 Then
            Return True
        ElseIf String.Compare(railway, "halt", StringComparison.OrdinalIgnoreCase) = 0 Then
            Return True
        ElseIf String.Compare(publicTransport, "station", StringComparison.OrdinalIgnoreCase) = 0 Then
            Return True
        ElseIf String.Compare(publicTransport, "stop_position", StringComparison.OrdinalIgnoreCase) = 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Function ExtractRailwayLines(
        features As List(Of GeoJsonImporter.T_GEOJSON_FEATURE)) As List(Of List(Of GeoJsonImporter.T_GEOJSON_COORDINATE))

        Dim result As New List(Of List(Of GeoJsonImporter.T_GEOJSON_COORDINATE))()

        For Each feature In features
            If feature.Status <> GeoJsonImporter.E_GEOJSON_FEATURE_STATUS.FEATURE_VALID Then Continue For
            If Not IsRailwayLineFeature(feature) Then Continue For
            ' Copies the coordinate list so that later reversing and concatenation leave the
            ' feature's own list unchanged.
            result.Add(New List(Of GeoJsonImporter.T_GEOJSON_COORDINATE)(feature.Coordinates))
        Next

        Return result
    End Function

    Private Function BuildRailwayRoute(
        lines As List(Of List(Of GeoJsonImporter.T_GEOJSON_COORDINATE))) As List(Of GeoJsonImporter.T_GEOJSON_COORDINATE)

        If lines Is Nothing OrElse lines.Count = 0 Then Return New List(Of GeoJsonImporter.T_GEOJSON_COORDINATE)()

        ' Uses vertex count rather than length as the seed; on a tie, the earlier line wins
        ' because the comparison is strict.
        Dim idxLongest As Integer = 0
        For i = 1 To lines.Count - 1
            If lines(i).Count > lines(idxLongest).Count Then
                idxLongest = i
            End If
        Next

        Dim route As List(Of GeoJsonImporter.T_GEOJSON_COORDINATE) = New List(Of GeoJsonImporter.T_GEOJSON_COORDINATE)(lines(idxLongest))
        Dim used As New HashSet(Of Integer)()
        used.Add(idxLongest)

        Dim remainingCount As Integer = lines.Count - 1
        ' Each pass attaches exactly one unused line, choosing the one whose nearest endpoint is
        ' closest to either end of the growing route. The cost is quadratic in the line count, and
        ' there is no distance limit, so even a distant line is joined.
        Do While remainingCount > 0
            Dim bestIdx As Integer = -1
            Dim bestReverse As Boolean = False
            Dim bestPrepend As Boolean = False
            Dim bestDist As Double = Double.MaxValue

            For i = 0 To lines.Count - 1
                If used.Contains(i) Then Continue For
                Dim candidate = lines(i)

                Dim dTailHead As Double = GeoDistance.GetDistanceMeters(
                    route(route.Count - 1).Lat, route(route.Count - 1).Lng,
                    candidate(0).Lat, candidate(0).Lng)

                Dim dTailTail As Double = GeoDistance.GetDistanceMeters(
                    route(route.Count - 1).Lat, route(route.Count - 1).Lng,
                    candidate(candidate.Count - 1).Lat, candidate(candidate.Count - 1).Lng)

                Dim dHeadHead As Double = GeoDistance.GetDistanceMeters(
                    route(0).Lat, route(0).Lng,
                    candidate(0).Lat, candidate(0).Lng)

                Dim dHeadTail As Double = GeoDistance.GetDistanceMeters(
                    route(0).Lat, route(0).Lng,
                    candidate(candidate.Count - 1).Lat, candidate(candidate.Count - 1).Lng)

                ' Four pairings are compared: route tail to candidate head or tail, and route head
                ' to candidate head or tail.
                Dim d As Double = Math.Min(Math.Min(dTailHead, dTailTail), Math.Min(dHeadHead, dHeadTail))

                If d < bestDist Then
                    bestDist = d
                    bestIdx = i
                    bestPrepend = False
                    bestReverse = False

                    ' The tie order here is tail-head, tail-tail, head-head, then head-tail.
                    ' Tail-head appends as-is; tail-tail appends reversed; head-head reverses and
                    ' prepends; head-tail prepends as-is. For example, if the route ends at B and
                    ' the candidate runs C to B, tail-tail is 0 and B to C is appended.
                    If d = dTailTail Then
                        bestReverse = True
                    ElseIf d = dHeadHead Then
                        bestPrepend = True
                        bestReverse = True
                    ElseIf d = dHeadTail Then
                        bestPrepend = True
                    End If
                End If
            Next

            ' Stops the loop if no candidate was chosen in this pass.
            If bestIdx = -1 Then Exit Do

            Dim nextLine As List(Of GeoJsonImporter.T_GEOJSON_COORDINATE)
            If bestReverse Then
                nextLine = ReverseCopy(lines(bestIdx))
            Else
                nextLine = New List(Of GeoJsonImporter.T_GEOJSON_COORDINATE)(lines(bestIdx))
            End If

            ' Endpoints are concatenated without merging, so a vertex shared at a junction appears
            ' twice in the route.
            If bestPrepend Then
                Dim combined As New List(Of GeoJsonImporter.T_GEOJSON_COORDINATE)()
                combined.AddRange(nextLine)
                combined.AddRange(route)
                route = combined
            Else
                route.AddRange(nextLine)
            End If

            used.Add(bestIdx)
            remainingCount -= 1
        Loop

        Return route
    End Function

    Private Function ExtractRailwayStations(
        features As List(Of GeoJsonImporter.T_GEOJSON_FEATURE)) As List(Of T_RAILWAY_STATION)

        Dim result As New List(Of T_RAILWAY_STATION)()

        For Each feature In features
            If feature.Status <> GeoJsonImporter.E_GEOJSON_FEATURE_STATUS.FEATURE_VALID Then Continue For
            If Not IsStationFeature(feature) Then Continue For
            If feature.Coordinates.Count = 0 Then Continue For

            ' Name lookup order is name, then name:en, then name:it; the result can still be
            ' empty, and JoinStationNames then uses OsmId.
            Dim name = feature.GetPropertyText("name")
            If String.IsNullOrEmpty(name) Then
                Dim nameEn = feature.GetPropertyText("name:en")
                Dim nameIt = feature.GetPropertyText("name:it")
                If Not String.IsNullOrEmpty(nameEn) Then
                    name = nameEn
                Else
                    name = nameIt
                End If
            End If

            Dim st As New T_RAILWAY_STATION()
            st.Name = name
            st.OsmId = feature.GetPropertyText("@id")
            st.Lat = feature.Coordinates(0).Lat
            st.Lng = feature.Coordinates(0).Lng
            result.Add(st)
        Next

        Return result
    End Function

    ''' <summary>
    ''' Returns the lowest and highest route indices reached by stations within SnapDistanceM. For
    ''' snapped indices {40, 12, 40, 75}, the distinct sorted list {12, 40, 75} gives the range 12
    ''' to 75.
    ''' </summary>
    Private Function TryDecideTrimRangeByStations(
        stations As List(Of T_RAILWAY_STATION),
        coords As List(Of GeoJsonImporter.T_GEOJSON_COORDINATE),
        SnapDistanceM As Double,
        ByRef startIdx As Integer,
        ByRef endIdx As Integer) As Boolean

        ' Sets the full range before the first return, so the ByRef outputs are defined on every
        ' False path.
        startIdx = 0
        endIdx = coords.Count - 1

        If stations Is Nothing OrElse stations.Count = 0 Then Return False
        If coords Is Nothing OrElse coords.Count = 0 Then Return False

        Dim idxList As New List(Of Integer)()
        For Each st In stations
            Dim idx = NearestCoordIndex(coords, st.Lat, st.Lng)
            If idx < 0 Then Continue For
            Dim d = GeoDistance.GetDistanceMeters(coords(idx).Lat, coords(idx).Lng, st.Lat, st.Lng)
            If d <= SnapDistanceM Then
                idxList.Add(idx)
            End If
        Next

        Dim sorted As List(Of Integer) = idxList.Distinct().OrderBy(Function(x) x).ToList()
        ' Two stations on the same vertex count once, so at least two different vertices are
        ' needed.
        If sorted.Count < 2 Then Return False

        startIdx = sorted.First()
        endIdx = sorted.Last()

        If startIdx < 0 Then startIdx = 0
        If endIdx > coords.Count - 1 Then endIdx = coords.Count - 1
        If startIdx >= endIdx Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Groups in-range stations by their nearest vertex; within a group they keep the order of the
    ''' station list.
    ''' </summary>
    Private Function BuildStationIndexMap(
        stations As List(Of T_RAILWAY_STATION),
        coords As List(Of GeoJsonImporter.T_GEOJSON_COORDINATE),
        SnapDistanceM As Double) As Dictionary(Of Integer, List(Of T_RAILWAY_STATION))

        Dim result As New Dictionary(Of Integer, List(Of T_RAILWAY_STATION))()
        If stations Is Nothing OrElse stations.Count = 0 Then Return result
        If coords Is Nothing OrElse coords.Count = 0 Then Return result

        For Each st In stations
            Dim idx = NearestCoordIndex(coords, st.Lat, st.Lng)
            If idx < 0 Then Continue For
            Dim d = GeoDistance.GetDistanceMeters(coords(idx).Lat, coords(idx).Lng, st.Lat, st.Lng)
            If d > SnapDistanceM Then Continue For

            If Not result.ContainsKey(idx) Then
                result(idx) = New List(Of T_RAILWAY_STATION)()
            End If
            result(idx).Add(st)
        Next

        Return result

    End Function

    Private Function NearestCoordIndex(
        coords As List(Of GeoJsonImporter.T_GEOJSON_COORDINATE),
        lat As Double,
        lng As Double) As Integer

        ' Returns -1 only for a missing or empty list; otherwise it scans linearly, and ties go to
        ' the lowest index.
        If coords Is Nothing OrElse coords.Count = 0 Then Return -1

        Dim bestIdx As Integer = 0
        Dim bestDist As Double = Double.MaxValue

        For i = 0 To coords.Count - 1
            Dim d = GeoDistance.GetDistanceMeters(coords(i).Lat, coords(i).Lng, lat, lng)
            If d < bestDist Then
                bestDist = d
                bestIdx = i
            End If
        Next

        Return bestIdx

    End Function

    ''' <summary>
    ''' Builds a new list holding the same elements in reverse order; the source list is not
    ''' modified.
    ''' </summary>
    Private Function ReverseCopy(
        src As List(Of GeoJsonImporter.T_GEOJSON_COORDINATE)) As List(Of GeoJsonImporter.T_GEOJSON_COORDINATE)

        Dim dst As New List(Of GeoJsonImporter.T_GEOJSON_COORDINATE)()
        For i = src.Count - 1 To 0 Step -1
            dst.Add(src(i))
        Next

        Return dst
    End Function

    ''' <summary>
    ''' Each station contributes its Name, else its OsmId, else nothing. Distinct keeps the first
    ''' occurrence of repeated names, and an all-empty group gives "".
    ''' </summary>
    Private Function JoinStationNames(stations As List(Of T_RAILWAY_STATION)) As String
        Dim names As New List(Of String)()
        For Each st In stations
            Dim n = ""
            If Not String.IsNullOrEmpty(st.Name) Then
                n = st.Name
            ElseIf Not String.IsNullOrEmpty(st.OsmId) Then
                n = st.OsmId
            End If
            If Not String.IsNullOrEmpty(n) Then names.Add(n)
        Next

        names = names.Distinct().ToList()
        If names.Count = 0 Then Return ""

        Return String.Join(" | ", names)
    End Function

    ''' <summary>
    ''' Sums the group sizes, so this is the number of stations snapped to the route.
    ''' </summary>
    Private Function CountMappedStations(
        stationMap As Dictionary(Of Integer, List(Of T_RAILWAY_STATION))) As Integer

        Dim total As Integer = 0
        For Each kv In stationMap
            total += kv.Value.Count
        Next
        Return total

    End Function

    ''' <summary>
    ''' Joins the two texts with " | " only when both are non-empty; otherwise it returns whichever
    ''' text is non-empty.
    ''' </summary>
    Private Function AppendText(baseText As String, addText As String) As String
        If String.IsNullOrEmpty(addText) Then Return baseText
        If String.IsNullOrEmpty(baseText) Then Return addText
        Return baseText & " | " & addText
    End Function

End Module
