' Turns already parsed GeoJSON features into import items, keeping only features marked valid and
' only Point and LineString geometries. Each kept feature becomes exactly one item that carries
' its original feature index, so callers can map items back to their source. For points, the write
' mode decides whether the feature's name goes into the point's label, its description, or
' nowhere.
Imports Turbo_GPX.GeoJsonImporter

Public Module GeoJsonImportDefault

    Public Function ImportFeatures(features As List(Of T_GEOJSON_FEATURE),
                                   WriteMode As GeoJsonImporter.WriteMode) As T_GEOJSON_IMPORT_DATA

        Dim data As New T_GEOJSON_IMPORT_DATA

        ' Input order is preserved, but skipped features leave gaps in the FeatureIndex sequence.
        For Each feature In features
            If feature.Status <> E_GEOJSON_FEATURE_STATUS.FEATURE_VALID Then
                Continue For
            End If

            Select Case feature.GeometryType
                Case E_GEOJSON_GEOMETRY_TYPE.GEOMETRY_POINT
                    data.Items.Add(BuildPointItem(feature, WriteMode))

                Case E_GEOJSON_GEOMETRY_TYPE.GEOMETRY_LINESTRING
                    data.Items.Add(BuildLineStringItem(feature))

                ' Any other geometry type is silently dropped and produces no item.
                Case Else
                    ' On ignore d'éventuels types supplémentaires ici.
            End Select
        Next

        Return data
    End Function

    Private Function BuildPointItem(feature As T_GEOJSON_FEATURE,
                                    WriteMode As GeoJsonImporter.WriteMode) As T_GEOJSON_IMPORT_ITEM

        Dim item As New T_GEOJSON_IMPORT_ITEM With {
            .FeatureIndex = feature.Index,
            .GeometryType = E_GEOJSON_GEOMETRY_TYPE.GEOMETRY_POINT
        }

        ' A point feature with no coordinates still yields an item, just with an empty Points
        ' list.
        If feature.Coordinates.Count = 0 Then
            Return item
        End If

        ' Only the first coordinate is used, and any extra coordinates on a point feature are
        ' ignored.
        Dim p As T_GEOJSON_IMPORT_POINT = BuildImportPoint(feature.Coordinates(0))

        Dim defaultName As String = GetDefaultName(feature)
        ' Any write mode other than Label or Desc leaves both fields unset.
        If WriteMode = GeoJsonImporter.WriteMode.Label Then
            p.Label = defaultName
        ElseIf WriteMode = GeoJsonImporter.WriteMode.Desc Then
            p.Description = defaultName
        End If

        item.Points.Add(p)
        Return item
    End Function

    Private Function BuildLineStringItem(feature As T_GEOJSON_FEATURE) As T_GEOJSON_IMPORT_ITEM
        Dim item As New T_GEOJSON_IMPORT_ITEM With {
            .FeatureIndex = feature.Index,
            .GeometryType = E_GEOJSON_GEOMETRY_TYPE.GEOMETRY_LINESTRING
        }

        ' Every coordinate is kept in order, so an empty LineString gives an item with no points.
        For Each coord In feature.Coordinates
            item.Points.Add(BuildImportPoint(coord))
        Next

        Return item
    End Function

    Private Function BuildImportPoint(coord As T_GEOJSON_COORDINATE) As T_GEOJSON_IMPORT_POINT
        Return New T_GEOJSON_IMPORT_POINT With {
            .Lat = coord.Lat,
            .Lng = coord.Lng,
            .Elev = coord.Elev
        }
    End Function

    Private Function GetDefaultName(feature As T_GEOJSON_FEATURE) As String
        Dim name As String = feature.GetPropertyText("name")
        If Not String.IsNullOrEmpty(name) Then
            Return name
        End If

        ' When "name" is null or empty, the result is whatever GetPropertyText returns for
        ' "name_en".
        Return feature.GetPropertyText("name_en")
    End Function

End Module
