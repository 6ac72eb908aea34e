' Reads GPX 1.0 and 1.1 track files into list-view rows and writes rows back out as GPX, with CSV
' export and per-row recalculation of derived values. Loading runs in stages. LoadGpxToDto parses
' and validates the XML into a DTO tree and sets GpxMeta.Load. GpxDtoToDomainRows flattens that
' tree into T_GPX_LISTITEM rows, and PostProcessDomain fills gap, cumulative distance, speed,
' heading and optionally slope. The rows are then cloned into mainForm.MasterRows before
' RefreshViewRowsAndRender builds ViewRows and fills the ListView. Saving goes the other way: rows
' carried in ListViewItem.Tag are picked by number or selection and written to a temporary file
' that then replaces the target. MasterRows, ViewRows, GpxMeta.Load/Save and LoadedPoints are
' shared state that these routines read and replace, so the order of calls matters.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Globalization

Public Module GpxFileIO
    ''' <summary>
    ''' Holds the points from the latest LoadGpxToListView call, numbered from 1 in view order; each
    ''' successful load swaps in a new list instead of appending to this one.
    ''' </summary>
    Public LoadedPoints As New List(Of GpxPoint)

    ''' <summary>
    ''' Namespace URIs for extension elements. ParseGpxSensorExtensions and the power path
    ''' definitions compare them verbatim with NamespaceURI, so an element under any other URI is
    ''' ignored. Saving emits only the v2, power v1 and slope/distance v1 namespaces.
    ''' </summary>
    Private Const NS_GARMIN_TPX_V1 As String = "http://www.garmin.com/xmlschemas/TrackPointExtension/v1"
    Private Const NS_GARMIN_TPX_V2 As String = "http://www.garmin.com/xmlschemas/TrackPointExtension/v2"
    ''' <summary>
    ''' Namespace for per-point slope and distance; these values are read in
    ''' ParseGpxSensorExtensions and written back whenever the saved rows carry either one.
    ''' </summary>
    Private Const NS_TGX_TPX_V1 As String = "https://www.lanleno.jp/turbo/gpx/xmlschemas/TrackPointExtension/v1" 'slope,distance
    Private Const NS_GARMIN_POWER_V1 As String = "http://www.garmin.com/xmlschemas/PowerExtension/v1" 'PowerInWatts
    ''' <summary>
    ''' A second URI accepted for a PowerInWatts element placed directly under extensions. It is
    ''' read but never written; saving always uses the power v1 namespace.
    ''' </summary>
    Private Const NS_URBANBIKER_POWER As String = "http://www.garmin.com/xmlschemas/PowerExtensionv1.xsd" 'PowerInWatts

    ''' <summary>
    ''' One step of a power lookup path; an element is followed only if both its local name and its
    ''' namespace URI match.
    ''' </summary>
    Private Structure GpxPowerPathElement
        Public LocalName As String
        Public NamespaceUri As String
    End Structure

    ''' <summary>
    ''' A named element path from the extensions node down to the power value. FindGpxPowerNode
    ''' walks Path in order, so the first entry must be a direct child of extensions.
    ''' </summary>
    Private Class GpxPowerFormatDefinition
        Public Name As String
        Public Path() As GpxPowerPathElement
    End Class
    ''' <summary>
    ''' Resets the loaded-file metadata and marks its bounds as automatic, so bounds from a previous
    ''' file do not remain flagged as fixed.
    ''' </summary>
    Public Sub ClearLoadedMeta()
        GpxMeta.ClearLoad()
        GpxMeta.Load.Meta_BoundsAuto = True
    End Sub

    '@@@250609
    '@@@250314
    '----------------------------------------------------------------------
    '能率的なのか、LVWの地ならし(あらかじめ)してGPX LVWに分割登録しよう
    '↓Heading, Slope, Distance, Gap, Speed
    '↓ここはメインのファイルLOADでしかやらんよう（スロープ計算だけに時間要する）
    '----------------------------------------------------------------------
    Public Function LoadGpxToListView(
        ByVal filePath As String,
        ByVal lvw As ListView,
        ByVal tz As TimeZoneInfo,
        ByVal lvTotal As ListView,
        ByVal mode As Integer,
        ByVal mainForm As frmMain,
        ByVal nn As Integer,
        ByVal mm As Integer,
        ByVal remainLimit As Integer,
        ByRef wasTruncated As Boolean,
        ByRef loadedCount As Integer
    ) As List(Of GpxPoint)
        'Load GPX to GpxFileDto
        'Convert GpxFileDto to GpxTreePointItem[] Concat
        'Ensure Slope
        'ClearData
        'Populate Listview For ViewRows
        'Max Limit
        'Load GPX Internal Convert
        Dim bAdjustToView As Boolean = True

        ' Loads one GPX file, appends its rows to MasterRows and rebuilds the view. The outputs
        ' are reset first, so an early Nothing return (file check, XML or value error) leaves
        ' wasTruncated False and loadedCount 0.
        wasTruncated = False
        loadedCount = 0
        ' LoadGpxToDto replaces GpxMeta.Load only on success. Its result is captured here and the
        ' previous metadata is put back at once. The new metadata is installed only after the mode
        ' 3 ClearData step below has run, so that step still sees the previous file's metadata.
        Dim metaBackup As GpxMeta.T_GPX_META = GpxMeta.Load
        Dim dto As GpxFileDto = LoadGpxToDto(filePath, remainLimit, "MAIN")
        Dim loadedMeta As GpxMeta.T_GPX_META = GpxMeta.Load
        GpxMeta.Load = metaBackup
        ' A failed load returns Nothing and leaves MasterRows and the list view untouched; callers
        ' must tell this apart from a returned list.
        If dto Is Nothing Then Return Nothing
        wasTruncated = dto.IsTruncated
        loadedCount = dto.LoadedPointCount
        ' Rows arrive with raw extension values: speed is already in km/h, and missing sensor
        ' values are NaN.
        Dim rows As List(Of frmMain.T_GPX_LISTITEM) = GpxDtoToDomainRows(dto, "MAIN")

        '----
        CM.DebOut($"[GPX][LVW][FIL][n/m={nn}/{mm}][LOD={loadedCount}][ROW={rows.Count}][Master={mainForm.MasterRows.Count}]", 1 << 30)
        '----
        If mainForm.MasterRows Is Nothing Then mainForm.MasterRows = New List(Of frmMain.T_GPX_LISTITEM)
        ' Starting value for the new rows' cumulative Distance. In mode 3 the view is cleared, so
        ' it stays 0. Otherwise the new track continues from the last master row: a master ending
        ' at 12,400 m makes the first new row 12,400 m and the next one 12,400 m plus its gap. It
        ' is used only when the recalc menu is checked.
        Dim baseDistance As Double = 0.0
        '----
        '下記のような条件でない限りは、元の総トラック距離で繋がる想定
        '[CH][DEP]Switch_Department(dep=3)
        '[TMR][DEP]DoTimerWork dep=1/2(2/3?) baseDist
        If mode <> 3 Then
            ' MasterRows is preferred over the list view because the view can hold interpolated
            ' rows or be capped by the point limit. The list view's last distance cell is only a
            ' fallback when no master rows exist.
            If mainForm.MasterRows IsNot Nothing AndAlso mainForm.MasterRows.Count > 0 Then
                baseDistance = mainForm.MasterRows.Last.Distance
            Else
                baseDistance = GetTailTotalMeters(lvw)
            End If
        End If
        '----
        If mainForm.mnuEditReCalc.Checked = True Then
            ' Only with the recalc menu checked are gap, distance, speed and heading recomputed
            ' from coordinates and times, overwriting any distance or speed read from extensions.
            ' Slope is skipped (SLOPE_PASS_SKIP), so slopes read from the file stay as they were.
            PostProcessDomain(rows, baseDistance, mainForm, SLOPE_PASS_SKIP, "MAIN")
        End If
        ' Mode 3 replaces the current data: the form is cleared and view interpolation is reset
        ' before the new rows are appended, which is also why baseDistance stayed 0.
        If mode = 3 Then
            mainForm.ClearData(True, 0, mode, "", "")
            GpxViewBuilder.ClearViewInterpolation(mainForm)
        End If

        GpxMeta.Load = loadedMeta

        ' Rows are cloned before being added, so MasterRows never shares instances with the local
        ' rows list and later edits to one do not reach the other.
        If rows IsNot Nothing AndAlso rows.Count > 0 Then
            For Each r In rows
                mainForm.MasterRows.Add(CloneGpxItem(r))
            Next
        End If

        '-------------------------
        If bAdjustToView Then
            ' The view is rebuilt from all of MasterRows, not just the new rows, so the list view
            ' and ViewRows show the appended file together with whatever was loaded before.
            mainForm.UpdateSensorViewFromLoadedData()
            lvw.Refresh()
            RefreshViewRowsAndRender(lvw, tz, mainForm)
            If mainForm.statsForm.isShow Then mainForm.statsForm.BuildStats_ALL(lvw)
        End If

        '-------------------------
        Dim rowsForMap As IList(Of frmMain.T_GPX_LISTITEM)
        ' bAdjustToView is set True above, so the returned points mirror ViewRows (including
        ' interpolated rows, if enabled) rather than only the file's own rows.
        If Not bAdjustToView Then
            rowsForMap = rows
        Else
            rowsForMap = mainForm.ViewRows
        End If
        ' The No field counts from 1 over rowsForMap, independent of the list view's own
        ' numbering.
        Dim list As New List(Of GpxPoint)(rowsForMap.Count)
        Dim measurementNumber As Integer = 1
        For Each item In rowsForMap
            list.Add(New GpxPoint With {
                .No = measurementNumber,
                .Time = item.TimeUtc,
                .Latitude = item.Latitude,
                .Longitude = item.Longitude,
                .Elevation = item.Elevation,
                .Speed = item.Speed,
                .Distance = item.Distance,
                .Gap = item.Gap,
                .Slope = item.Slope,
                .Heading = item.Heading,
                .HeadingDeg = item.HeadingDeg,
                .HR = item.HR,
                .Cadence = item.Cadence,
                .Power = item.Power,
                .AirTemp = item.AirTemp,
                .Label = item.Label,
                .Description = item.Description,
                .IsDecimated = False
            })
            measurementNumber += 1
        Next
        LoadedPoints = list
        Return list
    End Function


    ''' <summary>
    ''' Accepts only a root element named gpx whose version attribute is 1.0 or 1.1 and whose
    ''' namespace is the matching GPX namespace. A 1.1 file declared in the 1.0 namespace, a missing
    ''' version or any other version returns False.
    ''' </summary>
    Private Function ValidateGpxHeader(ByVal root As XmlElement) As Boolean
        If root Is Nothing Then Return False
        If root.LocalName <> "gpx" Then Return False
        Dim version As String = root.GetAttribute("version")
        Dim ns As String = root.NamespaceURI
        If version = "1.0" Then
            If ns <> "http://www.topografix.com/GPX/1/0" Then Return False
            Return True
        ElseIf version = "1.1" Then
            If ns <> "http://www.topografix.com/GPX/1/1" Then Return False
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Parses and validates a GPX file into a GpxFileDto, reading at most limit track points when
    ''' limit is 0 or more; a negative limit means no cap. Any bad point aborts the whole load. Each
    ''' failure path calls CM.ErrMsg with a file-check message and returns Nothing. GpxMeta.Load is
    ''' replaced with the parsed metadata only when the full parse succeeds.
    ''' </summary>
    Private Function LoadGpxToDto(ByVal path As String, ByVal limit As Integer, ByVal tgt As String) As GpxFileDto
        Dim progressText As String = "Loading GPX Data"
        Dim progressStarted As Boolean = False
        CM.DebOut($"[LOD][GPX][Path:{path}][Limit:{limit.ToString}]", 1 << 30)

        Dim parsedMeta As New GpxMeta.T_GPX_META()
        parsedMeta.Meta_BoundsAuto = True

        ' The file-level check runs before any XML is read. On failure its error code picks the
        ' message, and no progress scope is opened.
        Dim rc As FileCheckModule.T_FILE_CHECK_RESULT = FileCheckModule.CheckImportFile(path, FileCheckModule.E_IMPORT_FILE_KIND.GPX)
        If Not rc.IsOk Then
            CM.ErrMsg(FileCheckModule.GetFileCheckMessage(rc.ErrorCode, FileCheckModule.E_IMPORT_FILE_KIND.GPX), "")
            Return Nothing
        End If

        Try
            Dim gpxDoc As New XmlDocument()
            ' DTD processing is prohibited and no resolver is set, so a document with a DOCTYPE
            ' throws during Load (caught below as a format error) and no external resource is
            ' fetched.
            Dim xrs As New XmlReaderSettings()
            xrs.DtdProcessing = DtdProcessing.Prohibit
            xrs.XmlResolver = Nothing
            '----
            Using reader As XmlReader = XmlReader.Create(path, xrs)
                gpxDoc.Load(reader)
            End Using
            Dim gpxRoot As XmlElement = gpxDoc.DocumentElement
            If Not ValidateGpxHeader(gpxRoot) Then
                CM.ErrMsg(FileCheckModule.GetFileCheckMessage(FileCheckModule.E_FILE_CHECK_ERROR.INVALID_GPX, FileCheckModule.E_IMPORT_FILE_KIND.GPX), "")
                Return Nothing
            End If

            ' progressStarted records that a progress scope is open, so the Finally block ends it
            ' exactly once on any exception path; the success path ends the scope itself and
            ' clears the flag.
            ProgressHub.PROGRESS_BEGIN(progressText, False, tgt, False)
            progressStarted = True

            'Version
            Dim version As String = gpxRoot.GetAttribute("version")
            Dim gpxNamespace As String = gpxRoot.NamespaceURI

            'XmlNamespaceManager
            Dim nsmgr As New XmlNamespaceManager(gpxDoc.NameTable)
            ' The file's own root namespace is bound to the prefix g, so the same XPath works for
            ' both 1.0 and 1.1 files; elements outside that namespace are not matched.
            nsmgr.AddNamespace("g", gpxNamespace)

            'METADATA
            Dim name As String = ""
            Dim descr As String = ""
            Dim boundsNode As XmlNode = Nothing
            ' In 1.0, name and desc sit directly under gpx and there are no bounds to read. In 1.1
            ' they live under metadata, and bounds are read only from there.
            If version = "1.0" Then
                name = gpxRoot.SelectSingleNode("g:name", nsmgr)?.InnerText
                descr = gpxRoot.SelectSingleNode("g:desc", nsmgr)?.InnerText
            Else
                name = gpxRoot.SelectSingleNode("g:metadata/g:name", nsmgr)?.InnerText
                descr = gpxRoot.SelectSingleNode("g:metadata/g:desc", nsmgr)?.InnerText
                boundsNode = gpxRoot.SelectSingleNode("g:metadata/g:bounds", nsmgr)
            End If
            '---------------------------------------
            If descr Is Nothing Then descr = ""
            descr = descr.Replace(vbCrLf, " ").Replace(vbCr, " ").Replace(vbLf, " ").Trim()
            '---------------------------------------
            '----
            parsedMeta.Meta_Creator = gpxRoot.GetAttribute("creator")
            parsedMeta.Meta_Name = If(String.IsNullOrWhiteSpace(name), "", name.Trim)
            parsedMeta.Meta_Desc = descr

            'BOUND
            parsedMeta.Meta_BoundsAuto = True
            ' File bounds are adopted, switching BoundsAuto off, only when all four attributes
            ' parse, each lies within the validator's latitude or longitude range, and min is
            ' strictly below max on both axes. Any failure leaves bounds automatic; bad bounds
            ' attributes are never an error.
            If boundsNode IsNot Nothing Then
                Dim minLat, minLon, maxLat, maxLon As Double
                If 1 = 1 _
                 AndAlso Double.TryParse(boundsNode.Attributes("minlat")?.Value, NumberStyles.Any, CultureInfo.InvariantCulture, minLat) _
                 AndAlso Double.TryParse(boundsNode.Attributes("minlon")?.Value, NumberStyles.Any, CultureInfo.InvariantCulture, minLon) _
                 AndAlso Double.TryParse(boundsNode.Attributes("maxlat")?.Value, NumberStyles.Any, CultureInfo.InvariantCulture, maxLat) _
                 AndAlso Double.TryParse(boundsNode.Attributes("maxlon")?.Value, NumberStyles.Any, CultureInfo.InvariantCulture, maxLon) _
                 AndAlso minLat >= GpxValueValidator.GPX_SOURCE_LAT_MIN AndAlso minLat <= GpxValueValidator.GPX_SOURCE_LAT_MAX _
                 AndAlso maxLat >= GpxValueValidator.GPX_SOURCE_LAT_MIN AndAlso maxLat <= GpxValueValidator.GPX_SOURCE_LAT_MAX _
                 AndAlso minLon >= GpxValueValidator.GPX_SOURCE_LONG_MIN AndAlso minLon <= GpxValueValidator.GPX_SOURCE_LONG_MAX _
                 AndAlso maxLon >= GpxValueValidator.GPX_SOURCE_LONG_MIN AndAlso maxLon <= GpxValueValidator.GPX_SOURCE_LONG_MAX _
                 AndAlso minLat < maxLat AndAlso minLon < maxLon _
                 Then
                    If minLat <> 0 OrElse minLon <> 0 OrElse maxLat <> 0 OrElse maxLon <> 0 Then
                        parsedMeta.Meta_BoundsAuto = False
                        parsedMeta.Meta_BoundsMinLat = minLat
                        parsedMeta.Meta_BoundsMinLon = minLon
                        parsedMeta.Meta_BoundsMaxLat = maxLat
                        parsedMeta.Meta_BoundsMaxLon = maxLon
                    End If
                End If
            End If

            ' maxPoints serves only as the progress denominator. It is the count of all track
            ' points, reduced to limit when a smaller non-negative limit is given, and raised to 1
            ' when it would be 0 so the denominator is never 0. For example, 5,000 points with
            ' limit 2,000 gives 2,000.
            Dim maxPoints As Integer = gpxRoot.SelectNodes("g:trk/g:trkseg/g:trkpt", nsmgr).Count
            If limit >= 0 AndAlso limit < maxPoints Then maxPoints = limit
            If maxPoints <= 0 Then maxPoints = 1

            ' TruncatedLimit records the requested limit even when nothing is cut; IsTruncated and
            ' LoadedPointCount are filled in after the loops.
            Dim dto As New GpxFileDto With {
                .Version = version,
                .Creator = gpxRoot.GetAttribute("creator"),
                .MetadataName = parsedMeta.Meta_Name,
                .Tracks = New List(Of GpxTrackDto)(),
                .IsTruncated = False,
                .TruncatedLimit = limit,
                .LoadedPointCount = 0
            }

            Dim processed As Integer = 0
            Dim truncated As Boolean = False
            ' powerFormat starts empty and is passed ByRef for every point, so the first point
            ' whose extensions match a definition settles the power format for the rest of the
            ' file.
            Dim powerFormats As List(Of GpxPowerFormatDefinition) = GetGpxPowerFormatDefinitions(gpxNamespace)
            Dim powerFormat As GpxPowerFormatDefinition = Nothing

            ProgressHub.PROGRESS_UPDATEEX(0, maxPoints, progressText, 5, False, tgt, False, 100)
            For Each tnode As XmlNode In gpxRoot.SelectNodes("g:trk", nsmgr)
                Dim track As New GpxTrackDto
                track.Name = tnode.SelectSingleNode("g:name", nsmgr)?.InnerText
                track.Segments = New List(Of GpxSegmentDto)()

                For Each snode As XmlNode In tnode.SelectNodes("g:trkseg", nsmgr)
                    Dim seg As New GpxSegmentDto
                    seg.Points = New List(Of GpxPointDto)()

                    For Each pnode As XmlNode In snode.SelectNodes("g:trkpt", nsmgr)
                        ' The cap is checked before a point is parsed, so truncated becomes True
                        ' only when a point beyond the limit exists. A 2,000-point file with limit
                        ' 2,000 loads fully with IsTruncated False, while limit 0 stops at the
                        ' first point. Exit For leaves only this loop; the flag then stops the
                        ' segment and track loops too, after the partial segment and track are
                        ' added.
                        If limit >= 0 AndAlso processed >= limit Then
                            truncated = True
                            Exit For
                        End If
                        Dim pt As New GpxPointDto
                        ' ptNumber is the 1-based position across all tracks and segments and is
                        ' used only in error messages.
                        Dim ptNumber As Integer = processed + 1

                        Dim latText As String = pnode.Attributes("lat")?.Value
                        Dim lat As Double
                        Dim sourceValidation As String = ""
                        ' Latitude and longitude are mandatory. A missing value, a non-numeric one
                        ' (Float style, so thousands separators are refused) or an out-of-range
                        ' one throws InvalidDataException, which aborts the load with the point
                        ' number in the message.
                        If String.IsNullOrWhiteSpace(latText) Then
                            Throw New InvalidDataException("Point " & ptNumber.ToString & ": Latitude is required.")
                        End If
                        If Not Double.TryParse(latText, NumberStyles.Float, CultureInfo.InvariantCulture, lat) Then
                            Throw New InvalidDataException("Point " & ptNumber.ToString & ": Latitude must be a number.")
                        End If
                        If Not GpxValueValidator.ValidateGpxSourceLatitude(lat, sourceValidation) Then
                            Throw New InvalidDataException("Point " & ptNumber.ToString & ": " & sourceValidation)
                        End If
                        pt.Lat = lat

                        Dim lonText As String = pnode.Attributes("lon")?.Value
                        Dim lon As Double
                        If String.IsNullOrWhiteSpace(lonText) Then
                            Throw New InvalidDataException("Point " & ptNumber.ToString & ": Longitude is required.")
                        End If
                        If Not Double.TryParse(lonText, NumberStyles.Float, CultureInfo.InvariantCulture, lon) Then
                            Throw New InvalidDataException("Point " & ptNumber.ToString & ": Longitude must be a number.")
                        End If
                        If Not GpxValueValidator.ValidateGpxSourceLongitude(lon, sourceValidation) Then
                            Throw New InvalidDataException("Point " & ptNumber.ToString & ": " & sourceValidation)
                        End If
                        pt.Lon = lon

                        ' Elevation is optional. When present it must parse under the looser
                        ' NumberStyles.Any and pass the validator, or the load fails; when absent,
                        ' Ele stays empty.
                        Dim eleText As String = pnode.SelectSingleNode("g:ele", nsmgr)?.InnerText
                        If Not String.IsNullOrWhiteSpace(eleText) Then
                            Dim ele As Double
                            If Not Double.TryParse(eleText, NumberStyles.Any, CultureInfo.InvariantCulture, ele) Then
                                Throw New InvalidDataException("Point " & ptNumber.ToString & ": Elevation must be a number.")
                            End If
                            If Not GpxValueValidator.ValidateGpxSourceElevation(ele, True, sourceValidation) Then
                                Throw New InvalidDataException("Point " & ptNumber.ToString & ": " & sourceValidation)
                            End If
                            pt.Ele = ele
                        End If

                        ' Time is kept as raw text and is only parsed and checked here:
                        ' RoundtripKind honours any offset, and the resulting UTC instant is
                        ' validated. GpxDtoToDomainRows parses the text again to set TimeUtc.
                        pt.TimeRaw = pnode.SelectSingleNode("g:time", nsmgr)?.InnerText
                        If Not String.IsNullOrWhiteSpace(pt.TimeRaw) Then
                            Dim timeOffset As DateTimeOffset
                            If Not DateTimeOffset.TryParse(pt.TimeRaw.Trim(), CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, timeOffset) Then
                                Throw New InvalidDataException("Point " & ptNumber.ToString & ": Invalid time format.")
                            End If
                            If Not GpxValueValidator.ValidateGpxSourceTime(timeOffset.UtcDateTime, True, sourceValidation) Then
                                Throw New InvalidDataException("Point " & ptNumber.ToString & ": " & sourceValidation)
                            End If
                        End If

                        ' Name and desc go through the text validator even when absent (Nothing),
                        ' and a rejection throws like any other point error.
                        pt.Name = pnode.SelectSingleNode("g:name", nsmgr)?.InnerText
                        If Not GpxValueValidator.ValidateGpxSourceText(pt.Name, "Label", sourceValidation) Then
                            Throw New InvalidDataException("Point " & ptNumber.ToString & ": " & sourceValidation)
                        End If
                        pt.Desc = pnode.SelectSingleNode("g:desc", nsmgr)?.InnerText
                        If Not GpxValueValidator.ValidateGpxSourceText(pt.Desc, "Description", sourceValidation) Then
                            Throw New InvalidDataException("Point " & ptNumber.ToString & ": " & sourceValidation)
                        End If
                        pt.Extensions = New Dictionary(Of String, String)()

                        ' Parse extensions
                        Dim ext As GpxSensorExtensionDto = ParseGpxSensorExtensions(pnode, nsmgr, powerFormats, powerFormat)
                        pt.HR = ext.HR
                        pt.Cadence = ext.Cadence
                        pt.Power = ext.Power
                        pt.AirTemp = ext.AirTemp
                        pt.Speed = ext.Speed
                        pt.Course = ext.Course
                        pt.Distance = ext.Distance
                        pt.Slope = ext.Slope

                        ' pt is a structure, so it is added only after all its fields are set;
                        ' changing it afterwards would not reach the copy stored in the list.
                        seg.Points.Add(pt)
                        processed += 1
                        ProgressHub.PROGRESS_UPDATEEX(processed, maxPoints, progressText, 5, False, tgt, False, 100)
                    Next
                    track.Segments.Add(seg)
                    If truncated Then Exit For
                Next
                dto.Tracks.Add(track)
                If truncated Then Exit For
            Next
            ' This point is reached only after every selected point parsed, and it is the one
            ' place in this function where the metadata becomes GpxMeta.Load.
            dto.IsTruncated = truncated
            dto.LoadedPointCount = processed
            ProgressHub.PROGRESS_END(progressText, False, tgt, False)
            progressStarted = False
            GpxMeta.Load = parsedMeta
            Return dto
        Catch ex As InvalidDataException
            CM.DebOut($"[LOD][GPX][ERR][VAL][Path:{path}][MSG:{ex.Message}]", 1 << 30)
            CM.ErrMsg(FileCheckModule.GetFileCheckMessage(FileCheckModule.E_FILE_CHECK_ERROR.INVALID_GPX,
                                                          FileCheckModule.E_IMPORT_FILE_KIND.GPX) & vbCrLf & ex.Message, "")
            Return Nothing
        Catch ex As IOException
            CM.DebOut($"[LOD][GPX][ERR][IO][Path:{path}][MSG:{ex.Message}]", 1 << 30)
            CM.ErrMsg(FileCheckModule.GetFileCheckMessage(FileCheckModule.E_FILE_CHECK_ERROR.READ_FAILED,
                                                          FileCheckModule.E_IMPORT_FILE_KIND.GPX), "")
            Return Nothing
        Catch ex As Exception
            CM.DebOut($"[LOD][GPX][ERR][FMT][Path:{path}][MSG:{ex.Message}]", 1 << 30)
            CM.ErrMsg(FileCheckModule.GetFileCheckMessage(FileCheckModule.E_FILE_CHECK_ERROR.INVALID_GPX,
                                                          FileCheckModule.E_IMPORT_FILE_KIND.GPX), "")
            Return Nothing
        Finally
            If progressStarted Then
                ProgressHub.PROGRESS_END(progressText, False, tgt, False)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Builds the power lookup paths in priority order, since DetectGpxPowerFormat takes the first
    ''' match. The order is: nested PowerExtension/PowerInWatts, then PowerInWatts directly under
    ''' extensions, then the same under the alternate URI, and finally a lowercase power element in
    ''' the file's own GPX namespace, which is why gpxNamespace is passed in.
    ''' </summary>
    Private Function GetGpxPowerFormatDefinitions(ByVal gpxNamespace As String) As List(Of GpxPowerFormatDefinition)
        Dim formats As New List(Of GpxPowerFormatDefinition)()

        Dim garminExtension As New GpxPowerPathElement With {
            .LocalName = "PowerExtension",
            .NamespaceUri = NS_GARMIN_POWER_V1
        }
        Dim garminPower As New GpxPowerPathElement With {
            .LocalName = "PowerInWatts",
            .NamespaceUri = NS_GARMIN_POWER_V1
        }
        Dim garminLegacyPower As New GpxPowerPathElement With {
            .LocalName = "PowerInWatts",
            .NamespaceUri = NS_URBANBIKER_POWER
        }
        Dim stravaPower As New GpxPowerPathElement With {
            .LocalName = "power",
            .NamespaceUri = gpxNamespace
        }

        formats.Add(New GpxPowerFormatDefinition With {
            .Name = "GarminStandard",
            .Path = {garminExtension, garminPower}
        })
        formats.Add(New GpxPowerFormatDefinition With {
            .Name = "GarminDirect",
            .Path = {garminPower}
        })
        formats.Add(New GpxPowerFormatDefinition With {
            .Name = "UrbanBiker",
            .Path = {garminLegacyPower}
        })
        formats.Add(New GpxPowerFormatDefinition With {
            .Name = "Strava",
            .Path = {stravaPower}
        })

        Return formats
    End Function

    ''' <summary>
    ''' Returns the first definition whose path resolves under extRoot, or Nothing. A point without
    ''' any power element returns Nothing, so detection is retried on later points.
    ''' </summary>
    Private Function DetectGpxPowerFormat(ByVal extRoot As XmlNode,
                                          ByVal powerFormats As List(Of GpxPowerFormatDefinition)) As GpxPowerFormatDefinition
        If extRoot Is Nothing Then Return Nothing
        If powerFormats Is Nothing Then Return Nothing
        For Each format As GpxPowerFormatDefinition In powerFormats
            If FindGpxPowerNode(extRoot, format) IsNot Nothing Then
                CM.DebOut($"[GPX][PWR][FMT:{format.Name}]", 1 << 30)
                Return format
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Walks Path one level at a time, taking the first child element whose local name and
    ''' namespace both match. The path PowerExtension then PowerInWatts finds
    ''' extensions/PowerExtension/PowerInWatts, while a PowerInWatts directly under extensions does
    ''' not match that path. Any missing step returns Nothing.
    ''' </summary>
    Private Function FindGpxPowerNode(ByVal extRoot As XmlNode,
                                      ByVal powerFormat As GpxPowerFormatDefinition) As XmlNode
        If extRoot Is Nothing Then Return Nothing
        If powerFormat Is Nothing Then Return Nothing
        If powerFormat.Path Is Nothing OrElse powerFormat.Path.Length = 0 Then Return Nothing

        Dim currentNode As XmlNode = extRoot
        For pathIndex As Integer = 0 To powerFormat.Path.Length - 1
            Dim nextNode As XmlNode = Nothing
            For Each child As XmlNode In currentNode.ChildNodes
                If child.NodeType = XmlNodeType.Element AndAlso
                    child.LocalName = powerFormat.Path(pathIndex).LocalName AndAlso
                    child.NamespaceURI = powerFormat.Path(pathIndex).NamespaceUri Then
                    nextNode = child
                    Exit For
                End If
            Next
            If nextNode Is Nothing Then Return Nothing
            currentNode = nextNode
        Next
        Return currentNode
    End Function

    ''' <summary>
    ''' Reads HR, cadence, air temperature, speed, course, distance and slope from
    ''' TrackPointExtension children of the point's extensions element, and reads power through the
    ''' shared powerFormat. Values from the v2 namespace win over v1 whatever their order in the
    ''' file. Out-of-range or unparsable values are dropped silently rather than failing the load.
    ''' </summary>
    Private Function ParseGpxSensorExtensions(ByVal pt As XmlNode,
                                              ByVal nsmgr As XmlNamespaceManager,
                                              ByVal powerFormats As List(Of GpxPowerFormatDefinition),
                                              ByRef powerFormat As GpxPowerFormatDefinition) As GpxSensorExtensionDto
        Dim result As New GpxSensorExtensionDto()
        Dim extRoot As XmlNode = pt.SelectSingleNode("g:extensions", nsmgr)
        If extRoot Is Nothing Then Return result

        ' hrRaw and hrTpx2 use 0 for no value, and the others use Nothing. Keeping the v1 and v2
        ' values apart lets the v2 value be preferred at the end.
        Dim hrRaw As Integer = 0
        Dim hrTpx2 As Integer = 0
        Dim cadenceRaw As Double? = Nothing
        Dim cadenceTpx2 As Double? = Nothing
        Dim airTempRaw As Double? = Nothing
        Dim airTempTpx2 As Double? = Nothing
        Dim powerValue As Double? = Nothing

        For Each extNode As XmlNode In extRoot.ChildNodes
            If extNode.NodeType <> XmlNodeType.Element Then Continue For
            ' Only elements named TrackPointExtension are examined here; power elements are found
            ' separately through the format paths.
            If extNode.LocalName <> "TrackPointExtension" Then Continue For
            Dim extNamespace As String = extNode.NamespaceURI

            Select Case extNamespace
                ' This is the slope/distance block; a later element with the same name overwrites
                ' an earlier one.
                Case NS_TGX_TPX_V1
                    For Each child As XmlNode In extNode.ChildNodes
                        If child.NodeType <> XmlNodeType.Element Then Continue For
                        ' Children in a namespace other than their TrackPointExtension parent's
                        ' are skipped, so a v1 element inside a v2 block is not read.
                        If child.NamespaceURI <> extNamespace Then Continue For
                        Dim childNumericValue As Double
                        If Not TryParseGpxExtensionDouble(child.InnerText, childNumericValue) Then Continue For
                        Select Case child.LocalName
                            Case "distance"
                                result.Distance = childNumericValue
                            Case "slope"
                                result.Slope = childNumericValue
                        End Select
                    Next
                Case NS_GARMIN_TPX_V1, NS_GARMIN_TPX_V2
                    For Each child As XmlNode In extNode.ChildNodes
                        If child.NodeType <> XmlNodeType.Element Then Continue For
                        If child.NamespaceURI <> extNamespace Then Continue For
                        Select Case child.LocalName
                            Case "speed"
                                Dim rawSpeed As Double
                                ' Speed and course are taken only from v2 blocks. Speed must be
                                ' non-negative and no larger than Double.MaxValue / 3.6, so the
                                ' later m/s to km/h multiplication cannot overflow to infinity.
                                If extNamespace = NS_GARMIN_TPX_V2 AndAlso
                                    TryParseGpxExtensionDouble(child.InnerText, rawSpeed) AndAlso
                                    rawSpeed >= 0.0 AndAlso rawSpeed <= Double.MaxValue / 3.6 Then
                                    result.Speed = rawSpeed
                                End If
                            Case "course"
                                Dim rawCourseValue As Double
                                If extNamespace = NS_GARMIN_TPX_V2 AndAlso
                                    TryParseGpxExtensionDouble(child.InnerText, rawCourseValue) AndAlso
                                    rawCourseValue >= 0 AndAlso rawCourseValue < 360 Then
                                    result.Course = rawCourseValue
                                End If
                            Case "hr"
                                Dim hrValue As Integer
                                ' Heart rate accepts integers from 1 to 255, so 0 means absent;
                                ' cadence accepts 0 to 255. Decimal text such as 90.5 fails
                                ' Integer.TryParse and is dropped.
                                If Integer.TryParse(child.InnerText.Trim, NumberStyles.Integer, CultureInfo.InvariantCulture, hrValue) AndAlso
                                    hrValue > 0 AndAlso hrValue <= 255 Then
                                    If extNamespace = NS_GARMIN_TPX_V2 Then
                                        hrTpx2 = hrValue
                                    Else
                                        hrRaw = hrValue
                                    End If
                                End If
                            Case "cad"
                                Dim cadValue As Integer
                                If Integer.TryParse(child.InnerText.Trim, NumberStyles.Integer, CultureInfo.InvariantCulture, cadValue) AndAlso
                                    cadValue >= 0 AndAlso cadValue <= 255 Then
                                    If extNamespace = NS_GARMIN_TPX_V2 Then
                                        cadenceTpx2 = CDbl(cadValue)
                                    Else
                                        cadenceRaw = CDbl(cadValue)
                                    End If
                                End If
                            Case "atemp"
                                Dim airTempValue As Double
                                If TryParseGpxExtensionDouble(child.InnerText, airTempValue) Then
                                    If extNamespace = NS_GARMIN_TPX_V2 Then
                                        airTempTpx2 = airTempValue
                                    Else
                                        airTempRaw = airTempValue
                                    End If
                                End If
                        End Select
                    Next
            End Select
        Next

        ' Detection runs until one point matches. After that the same path is used for every later
        ' point, so power stored in a different layout on later points is not read.
        If powerFormat Is Nothing Then
            powerFormat = DetectGpxPowerFormat(extRoot, powerFormats)
        End If
        If powerFormat IsNot Nothing Then
            Dim powerNode As XmlNode = FindGpxPowerNode(extRoot, powerFormat)
            Dim powerValueRaw As Integer
            ' Power must be an integer from 0 to 65535; a non-integer or out-of-range value leaves
            ' Power empty.
            If powerNode IsNot Nothing AndAlso
                Integer.TryParse(powerNode.InnerText.Trim, NumberStyles.Integer, CultureInfo.InvariantCulture, powerValueRaw) AndAlso
                powerValueRaw >= 0 AndAlso powerValueRaw <= 65535 Then
                powerValue = CDbl(powerValueRaw)
            End If
        End If

        ' v2 wins whenever it had a valid value: hr 140 in v1 and 142 in v2 gives 142, while v1
        ' alone gives 140.
        result.HR = If(hrTpx2 > 0, hrTpx2, hrRaw)
        result.Cadence = If(cadenceTpx2.HasValue, cadenceTpx2, cadenceRaw)
        result.AirTemp = If(airTempTpx2.HasValue, airTempTpx2, airTempRaw)
        result.Power = powerValue
        Return result
    End Function

    ''' <summary>
    ''' Trims the text and parses it with invariant Float style. NaN and infinity results are
    ''' refused, so callers never store non-finite extension values. value is reset to 0 before
    ''' parsing.
    ''' </summary>
    Private Function TryParseGpxExtensionDouble(ByVal raw As String,
                                                ByRef value As Double) As Boolean
        value = 0.0
        If String.IsNullOrWhiteSpace(raw) Then Return False
        If Not Double.TryParse(raw.Trim, NumberStyles.Float, CultureInfo.InvariantCulture, value) Then Return False
        If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Carries per-point sensor values from ParseGpxSensorExtensions to the point DTO; HR 0 and
    ''' empty nullables mean the value was absent.
    ''' </summary>
    Private Structure GpxSensorExtensionDto
        Public HR As Integer
        Public Cadence As Double?
        Public Power As Double?
        Public AirTemp As Double?
        Public Speed As Double?
        Public Course As Double?
        Public Distance As Double?
        Public Slope As Double?
    End Structure

    ''' <summary>
    ''' Flattens every track and segment into one row list in file order, so segment boundaries are
    ''' lost. Absent values become NaN (or 0 for elevation and HR), and times become UTC DateTime
    ''' values, with DateTime.MinValue meaning no time. Extension speed is converted from m/s to
    ''' km/h (5 m/s gives 18 km/h), and the m/s value is kept in RawSpeed.
    ''' </summary>
    Private Function GpxDtoToDomainRows(ByVal dto As GpxFileDto, ByVal tgt As String) As List(Of frmMain.T_GPX_LISTITEM)
        '--------------------------------------------------
        'DTO[Point]->GpxPoint->LVI Convert
        '--------------------------------------------------
        Dim progressText As String = "Converting GPX Data"
        Dim totalCount As Integer = 0

        ProgressHub.PROGRESS_BEGIN(progressText, False, tgt, False)
        For Each trk In dto.Tracks
            For Each seg In trk.Segments
                totalCount += seg.Points.Count
            Next
        Next
        ' Points are counted first only to give progress a total; an empty DTO uses 1.
        If totalCount <= 0 Then totalCount = 1
        Dim rows As New List(Of frmMain.T_GPX_LISTITEM)
        Dim converted As Integer = 0
        ProgressHub.PROGRESS_UPDATEEX(0, totalCount, progressText, 5, False, tgt, False, 100)
        For Each trk In dto.Tracks
            For Each seg In trk.Segments
                For Each pt In seg.Points
                    Dim tUtc As DateTime = Nothing
                    Dim timeOffset As DateTimeOffset
                    If Not String.IsNullOrWhiteSpace(pt.TimeRaw) AndAlso
                       DateTimeOffset.TryParse(pt.TimeRaw.Trim(), CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, timeOffset) Then
                        tUtc = timeOffset.UtcDateTime
                    End If
                    rows.Add(New frmMain.T_GPX_LISTITEM With {
                    .TimeUtc = tUtc,
                    .Latitude = pt.Lat,
                    .Longitude = pt.Lon,
                    .Elevation = If(pt.Ele.HasValue, pt.Ele.Value, 0.0),
                    .Speed = If(pt.Speed.HasValue, pt.Speed.Value * 3.6, Double.NaN),
                    .Distance = If(pt.Distance.HasValue, pt.Distance.Value, Double.NaN),
                    .Gap = Double.NaN,
                    .Slope = If(pt.Slope.HasValue, pt.Slope.Value, Double.NaN),
                    .Heading = DegreesTo16Wind(If(pt.Course.HasValue, pt.Course.Value, Double.NaN)),
                    .HeadingDeg = If(pt.Course.HasValue, pt.Course.Value, Double.NaN),
                    .HR = pt.HR,
                    .Cadence = If(pt.Cadence.HasValue, pt.Cadence.Value, Double.NaN),
                    .Power = If(pt.Power.HasValue, pt.Power.Value, Double.NaN),
                    .AirTemp = If(pt.AirTemp.HasValue, pt.AirTemp.Value, Double.NaN),
                    .RawSpeed = If(pt.Speed.HasValue, pt.Speed.Value, Double.NaN),
                    .RawCourse = If(pt.Course.HasValue, pt.Course.Value, Double.NaN),
                    .Label = pt.Name,
                    .Description = pt.Desc
                })
                    converted += 1
                    ProgressHub.PROGRESS_UPDATEEX(converted, totalCount, progressText, 5, False, tgt, False, 100)
                Next
            Next
        Next
        ProgressHub.PROGRESS_END(progressText, False, tgt, False)
        Return rows
    End Function

    ''' <summary>
    ''' Recomputes derived values in place, in this order: gap to the previous row, cumulative
    ''' distance starting at baseDistance, speed from the time difference, heading toward the next
    ''' row, and slope using mainForm.prmSlope only for SLOPE_PASS_ALL. With SLOPE_PASS_SKIP
    ''' mainForm is not touched, which is why LoadTrackRowsForGhost can pass Nothing.
    ''' </summary>
    Friend Sub PostProcessDomain(
        ByVal rows As List(Of frmMain.T_GPX_LISTITEM),
        ByVal baseDistance As Double,
        ByVal mainForm As frmMain,
        Optional ByVal slopePassMode As Integer = SLOPE_PASS_ALL,
        Optional ByVal tgt As String = "MAIN"
    )
        If rows Is Nothing OrElse rows.Count = 0 Then Exit Sub
        Dim accDistance As Double = baseDistance
        Dim progressText As String = "Processing GPX Data"
        ProgressHub.PROGRESS_BEGIN(progressText, False, tgt, False)
        Dim totalCount As Integer = rows.Count
        For i As Integer = 0 To totalCount - 1
            Dim prevIndex As Integer = Math.Max(0, i - 1)
            Dim gap As Double = 0.0
            ' The first row has no predecessor, so its gap and speed are 0 and its distance equals
            ' baseDistance.
            If i > 0 Then
                gap = GeoDistance.GetDistanceMeters(rows(prevIndex).Latitude, rows(prevIndex).Longitude, rows(i).Latitude, rows(i).Longitude)
            End If
            accDistance += gap
            Dim speedKmH As Double = 0.0
            ' Speed is km/h from the straight-line gap over the elapsed seconds. It stays 0 when
            ' either time is missing or time does not advance. For example, 100 m in 20 s gives
            ' 0.1 km / (20 / 3600 h) = 18 km/h.
            If i > 0 AndAlso rows(i).TimeUtc <> DateTime.MinValue AndAlso rows(prevIndex).TimeUtc <> DateTime.MinValue Then
                Dim sec As Double = (rows(i).TimeUtc - rows(prevIndex).TimeUtc).TotalSeconds
                If sec > 0.0 Then speedKmH = gap / 1000.0 / (sec / 3600.0)
            End If
            rows(i).Gap = gap
            rows(i).Distance = accDistance
            rows(i).Speed = speedKmH
            ProgressHub.PROGRESS_UPDATEEX(i + 1, totalCount, progressText, 5, False, tgt, False, 100)
        Next
        ' Heading is assigned after the distance loop because it looks forward to the next row;
        ' the last row gets a blank heading and NaN degrees.
        Dim headingDeg() As Double = Nothing
        Dim heading16 As String() = BuildHeading16FromNext(rows, headingDeg)
        For i As Integer = 0 To rows.Count - 1
            rows(i).Heading = heading16(i)
            rows(i).HeadingDeg = headingDeg(i)
        Next
        If slopePassMode = SLOPE_PASS_ALL Then
            ' Slope runs last because it needs the whole row list with distances already set; the
            ' result is read with one entry per row.
            Dim slopeValues() As Double = GpxSlope.AssignSlope_Calc(rows, mainForm.prmSlope.idx, mainForm.prmSlope.win_siz, mainForm.prmSlope.gap, mainForm.prmSlope.distance, True, "MAIN")
            For i As Integer = 0 To totalCount - 1
                rows(i).Slope = slopeValues(i)
            Next
        End If
        ProgressHub.PROGRESS_END(progressText, False, tgt, False)
    End Sub

    ''' <summary>
    ''' Shifts each row's TimeUtc into tz in place, skipping MinValue rows. A time whose Kind is not
    ''' Utc is first treated as local and converted to UTC.
    ''' </summary>
    Private Sub AdjustDomainTimesForView(
        ByVal rows As List(Of frmMain.T_GPX_LISTITEM),
        ByVal tz As TimeZoneInfo
    )
        If rows Is Nothing Then Exit Sub
        For i As Integer = 0 To rows.Count - 1
            If rows(i).TimeUtc = DateTime.MinValue Then Continue For
            Dim utc As DateTime = If(rows(i).TimeUtc.Kind = DateTimeKind.Utc,
            rows(i).TimeUtc,
            rows(i).TimeUtc.ToUniversalTime())
            'ローカル表示のための変更で記録されるので、整合されたUTCを利用不可
            'MASTERModified 破壊的
            rows(i).TimeUtc = TimeZoneInfo.ConvertTimeFromUtc(utc, tz)
        Next
    End Sub

    ''' <summary>
    ''' Builds ListViewItems for up to maxRows rows and appends them. Returns True when rows were
    ''' left out by the cap or the cap was already reached, otherwise False. Mode 3 replaces the
    ''' list; other modes append after the existing items.
    ''' </summary>
    Private Function RenderListViewFromDomain(
        ByVal rows As List(Of frmMain.T_GPX_LISTITEM),
        ByVal lvw As ListView,
        ByVal mode As Integer,
        ByVal tz As TimeZoneInfo,
        ByVal mainForm As frmMain,
        Optional ByVal BlankSlope As Boolean = False,
        Optional ByVal maxRows As Integer = -1
    ) As Boolean
        '--------------------------------------------------
        'LVI ITEMSAdd
        '--------------------------------------------------
        If lvw Is Nothing Then Return False
        If rows Is Nothing OrElse rows.Count = 0 Then Return False
        Dim beforeCount As Integer = 0
        Dim addTarget As Integer = rows.Count
        Dim truncated As Boolean = False
        ' In mode 3 the list is cleared below, so existing items do not count against maxRows.
        If mode <> 3 Then
            beforeCount = lvw.Items.Count
        End If
        '----
        If maxRows >= 0 Then
            addTarget = maxRows - beforeCount
            If addTarget <= 0 Then
                CM.DebOut($"[LVW][LIMIT][SKIP][Max:{maxRows}][Current:{beforeCount}]", CM.LVL_INFO)
                Return True
            Else
                If addTarget < rows.Count Then
                    truncated = True
                Else
                    addTarget = rows.Count
                End If
            End If
        End If
        Dim progressText As String = "Building GPX List"
        ' Items are created while the list is in BeginUpdate but added afterwards through the
        ' batched helper, which opens its own update and progress scope.
        Dim addItems As New List(Of ListViewItem)(addTarget)
        Dim measurementNumber As Long = 0
        ProgressHub.PROGRESS_BEGIN(progressText, False, "MAIN", False)
        lvw.BeginUpdate()
        Try
            If mode = 3 Then
                lvw.Items.Clear()
            End If
            ' Numbering is read after the mode 3 clear, so a replaced list starts at 1 and an
            ' appended one continues at the item count plus 1.
            measurementNumber = If(lvw.Items.Count = 0, 1, lvw.Items.Count + 1)
            Dim total As Integer = addTarget
            Dim done As Integer = 0
            For i As Integer = 0 To addTarget - 1
                Dim item = GpxListViewRegister.CreateItem(rows(i), measurementNumber, tz, False, BlankSlope)
                addItems.Add(item)
                measurementNumber += 1
                done += 1
                ProgressHub.PROGRESS_UPDATEEX(done, total, progressText, 5, False, "MAIN", False, 100)
            Next
        Finally
            ProgressHub.PROGRESS_END(progressText, False, "MAIN", False)
            lvw.EndUpdate()
        End Try
        If addItems.Count > 0 Then
            AddListViewItemsBatchedLite(lvw, addItems, mainForm, 500)
        End If
        If truncated Then
            CM.DebOut($"[LVW][LIMIT][CUT][Max:{maxRows}][Current:{beforeCount}][Render:{addTarget}][Total:{rows.Count}]", CM.LVL_INFO)
        End If
        Return truncated
    End Function
    ''' <summary>
    ''' Adds prepared items in chunks of batchSize: 1,234 items with a batch of 500 go in as 500,
    ''' 500 and 234. Sorting and grouping are switched off during the add and restored in Finally.
    ''' The loop advances by the chunk size each pass, so batchSize is expected to be positive.
    ''' </summary>
    Public Sub AddListViewItemsBatchedLite(lv As ListView, items As List(Of ListViewItem), mainForm As frmMain, Optional batchSize As Integer = 500)
        If lv Is Nothing OrElse items Is Nothing OrElse items.Count = 0 Then Exit Sub
        Dim totalAdded As Integer = items.Count
        Dim processed As Integer = 0
        Dim savedSorting As SortOrder = lv.Sorting
        Dim savedShowGroups As Boolean = lv.ShowGroups
        lv.Sorting = SortOrder.None
        lv.ShowGroups = False
        Try
            ' DoubleBuffered is protected on Control, so it is set through reflection; any failure
            ' is swallowed and the add continues without it.
            Dim pi = GetType(Control).GetProperty("DoubleBuffered", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
            If pi IsNot Nothing Then pi.SetValue(lv, True, Nothing)
        Catch
        End Try
        Dim progressText As String = "Updating GPX List"
        ProgressHub.PROGRESS_BEGIN(progressText, False, "MAIN", False)
        lv.BeginUpdate()
        Try
            While processed < totalAdded
                Dim subBatch As Integer = Math.Min(batchSize, totalAdded - processed)
                lv.Items.AddRange(items.GetRange(processed, subBatch).ToArray())
                processed += subBatch
                ProgressHub.PROGRESS_UPDATEEX(processed, totalAdded, progressText, 5, False, "MAIN", False, 100)
            End While
        Finally
            lv.EndUpdate()
            ' After EndUpdate, pending messages are pumped so the list repaints before the item
            ' count is output and sorting is restored.
            Application.DoEvents()
            mainForm.OutputlvwCount()
            lv.Sorting = savedSorting
            lv.ShowGroups = savedShowGroups
            ProgressHub.PROGRESS_END(progressText, False, "MAIN", False)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the last item's distance cell as an invariant-culture number. An empty list or
    ''' unparsable text gives 0, so appended rows then start from 0.
    ''' </summary>
    Private Function GetTailTotalMeters(lv As ListView) As Double
        If lv Is Nothing OrElse lv.Items Is Nothing OrElse lv.Items.Count = 0 Then Return 0.0
        Dim lastItemDist As Double
        If Double.TryParse(lv.Items(lv.Items.Count - 1).SubItems(LVW_DIST).Text, NumberStyles.Any, CultureInfo.InvariantCulture, lastItemDist) Then
            Return lastItemDist
        End If
        Return 0.0
    End Function
    ''' <summary>
    ''' Saves the items chosen by mode and number range as GPX; mainForm must be an frmMain, since
    ''' it is cast directly.
    ''' </summary>
    Public Sub SaveGpxFromListView(lv As ListView, filePath As String, mode As Integer, mainForm As Form _
                                        , startNo As Integer, endNo As Integer, Optional extended As Boolean = False)
        'ListViewの内容を世代順フィルタし、GPX形式で保存する
        WriteGpxFile(GetSaveTargetItemsFromListView(lv, mode, startNo, endNo), filePath, CType(mainForm, frmMain), extended)
    End Sub
    Private Sub MakeSaveMeta(mainForm As frmMain)
        Dim appTitle As String = My.Application.Info.Title
        Dim appCompanyName As String = My.Application.Info.CompanyName
        Dim appCopyRight As String = My.Application.Info.Copyright

        GpxMeta.ClearSave()

        If String.IsNullOrWhiteSpace(appTitle) Then appTitle = Application.ProductName
        If String.IsNullOrWhiteSpace(appCompanyName) Then appCompanyName = "Turbo GPX"

        Dim copyAuthor As String = appCompanyName
        Dim copyYear As String = ExtractCopyrightYear(appCopyRight)

        GpxMeta.Save.Meta_Creator = appTitle
        GpxMeta.Save.Meta_Name = GpxMeta.Load.Meta_Name
        GpxMeta.Save.Meta_Desc = GpxMeta.Load.Meta_Desc
        GpxMeta.Save.Meta_Keywords = ""
        GpxMeta.Save.Meta_TimeUtc = DateTime.UtcNow
        GpxMeta.Save.Meta_AuthorName = appCompanyName   'Authorは作成者'
        GpxMeta.Save.Meta_AuthorEmailId = ""
        GpxMeta.Save.Meta_AuthorEmailDomain = ""
        GpxMeta.Save.Meta_AuthorLinkHref = ""
        GpxMeta.Save.Meta_AuthorLinkText = ""
        GpxMeta.Save.Meta_CopyAuthor = copyAuthor       'Copyright Authorは権利者'
        GpxMeta.Save.Meta_CopyYear = copyYear           'Copyright Yearは権利年'
        GpxMeta.Save.Meta_CopyLicense = ""
        GpxMeta.Save.Meta_LinkHref = ""
        GpxMeta.Save.Meta_LinkText = ""
        '読み込んだbound情報は引き継がず、保存時に自動算出する
        GpxMeta.Save.Meta_BoundsAuto = True
    End Sub
    Private Function ExtractCopyrightYear(ByVal src As String) As String
        If String.IsNullOrWhiteSpace(src) Then Return DateTime.Now.Year.ToString()

        Dim m As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(src, "\b(19|20)\d{2}\b")
        If m.Success Then Return m.Value

        Return DateTime.Now.Year.ToString()
    End Function
    ''' <summary>
    ''' Writes items as a GPX 1.1 file with one trk and one trkseg, whatever tracks or segments the
    ''' rows came from. Output goes to a randomly named file in the target's directory and only then
    ''' replaces or becomes the target, so an exception while writing leaves any existing file as it
    ''' was. The Finally block removes a leftover temp file.
    ''' </summary>
    Private Sub WriteGpxFile(items As List(Of ListViewItem), filePath As String, mainForm As frmMain _
                                       , Optional extended As Boolean = False)
        ' ListViewの内容をGPX形式に変換して保存する
        Dim progressText As String = "Saving GPX File"
        ProgressHub.PROGRESS_BEGIN(progressText, False, "MAIN", False)
        Dim tempPath As String = Nothing
        Dim tempFileCreated As Boolean = False
        Try
            ' The temp file sits in the same directory as the target, so Replace and Move stay
            ' within one volume.
            tempPath = Path.Combine(Path.GetDirectoryName(Path.GetFullPath(filePath)), Path.GetRandomFileName())
            MakeSaveMeta(mainForm)

            ' First pass over the rows: decide which extension namespaces will be needed, using
            ' the same tests as the per-point flags below, and collect bounds from rows with
            ' numeric coordinates. Starting at plus or minus infinity means the first such point
            ' sets all four values.
            Dim boundMinLat As Double = Double.PositiveInfinity
            Dim boundMinLon As Double = Double.PositiveInfinity
            Dim boundMaxLat As Double = Double.NegativeInfinity
            Dim boundMaxLon As Double = Double.NegativeInfinity
            Dim hasBoundPoint As Boolean = False
            Dim usesGpxTrackPointExtensionV2 As Boolean = False
            Dim usesGarminPowerExtensionV1 As Boolean = False
            Dim usesTgxTrackPointExtensionV1 As Boolean = False

            For Each item In items
                Dim r As frmMain.T_GPX_LISTITEM = TryCast(item.Tag, frmMain.T_GPX_LISTITEM)
                If r Is Nothing Then Continue For
                If (r.HR > 0 AndAlso r.HR <= 255) OrElse (Not Double.IsNaN(r.Cadence) AndAlso Not Double.IsInfinity(r.Cadence) AndAlso r.Cadence >= 0 AndAlso r.Cadence <= 255) OrElse (Not Double.IsNaN(r.AirTemp) AndAlso Not Double.IsInfinity(r.AirTemp)) Then
                    usesGpxTrackPointExtensionV2 = True
                End If
                If (Not Double.IsNaN(r.Power) AndAlso Not Double.IsInfinity(r.Power) AndAlso r.Power >= 0 AndAlso r.Power <= 65535) Then
                    usesGarminPowerExtensionV1 = True
                End If
                If (Not Double.IsNaN(r.Speed) AndAlso Not Double.IsInfinity(r.Speed) AndAlso r.Speed >= 0) OrElse (Not Double.IsNaN(r.HeadingDeg) AndAlso Not Double.IsInfinity(r.HeadingDeg) AndAlso r.HeadingDeg >= 0 AndAlso r.HeadingDeg < 360) Then
                    usesGpxTrackPointExtensionV2 = True
                End If
                If (Not Double.IsNaN(r.Distance) AndAlso Not Double.IsInfinity(r.Distance)) OrElse (Not Double.IsNaN(r.Slope) AndAlso Not Double.IsInfinity(r.Slope)) Then
                    usesTgxTrackPointExtensionV1 = True
                End If
                If GpxMeta.Save.Meta_BoundsAuto AndAlso Not Double.IsNaN(r.Latitude) AndAlso Not Double.IsNaN(r.Longitude) Then
                    If r.Latitude < boundMinLat Then boundMinLat = r.Latitude
                    If r.Longitude < boundMinLon Then boundMinLon = r.Longitude
                    If r.Latitude > boundMaxLat Then boundMaxLat = r.Latitude
                    If r.Longitude > boundMaxLon Then boundMaxLon = r.Longitude
                    hasBoundPoint = True
                End If
            Next

            ' CreateNew fails rather than overwrite if the random name already exists.
            ' tempFileCreated is set only after creation, so cleanup never deletes a file this
            ' call did not create.
            Using fs As New FileStream(tempPath, FileMode.CreateNew, FileAccess.Write, FileShare.None)
                tempFileCreated = True
                ' Writes UTF-8 without a byte order mark.
                Using writer As New XmlTextWriter(fs, New UTF8Encoding(False))
                    writer.Formatting = Formatting.Indented
                    writer.WriteStartDocument()
                    writer.WriteStartElement("gpx")
                    writer.WriteAttributeString("version", "1.1")
                    writer.WriteAttributeString("creator", If(GpxMeta.Save.Meta_Creator = "", "Turbo GPX", GpxMeta.Save.Meta_Creator))
                    writer.WriteAttributeString("xmlns", "http://www.topografix.com/GPX/1/1")
                    ' Prefixes are declared on the root only when extended output is on and at
                    ' least one row will use that namespace, so a plain save carries no extension
                    ' declarations.
                    If extended AndAlso usesGpxTrackPointExtensionV2 Then
                        writer.WriteAttributeString("xmlns", "gpxtpx", Nothing, NS_GARMIN_TPX_V2)
                    End If
                    If extended AndAlso usesGarminPowerExtensionV1 Then
                        writer.WriteAttributeString("xmlns", "gpxpx", Nothing, NS_GARMIN_POWER_V1)
                    End If
                    If extended AndAlso usesTgxTrackPointExtensionV1 Then
                        writer.WriteAttributeString("xmlns", "tgx", Nothing, NS_TGX_TPX_V1)
                    End If
                    '--------------------------------------------------
                    'META友好的関連要素の完全対応
                    '--------------------------------------------------
                    writer.WriteStartElement("metadata")
                    If GpxMeta.Save.Meta_Name <> "" Then
                        writer.WriteElementString("name", GpxMeta.Save.Meta_Name)
                    End If
                    If GpxMeta.Save.Meta_Desc <> "" Then
                        writer.WriteElementString("desc", GpxMeta.Save.Meta_Desc)
                    End If
                    'Author
                    If GpxMeta.Save.Meta_AuthorName <> "" OrElse
 GpxMeta.Save.Meta_AuthorEmailId <> "" OrElse
 GpxMeta.Save.Meta_AuthorLinkHref <> "" Then
                        writer.WriteStartElement("author")
                        If GpxMeta.Save.Meta_AuthorName <> "" Then
                            writer.WriteElementString("name", GpxMeta.Save.Meta_AuthorName)
                        End If
                        ' email is written only when both id and domain are set, as the GPX email
                        ' type requires both attributes.
                        If GpxMeta.Save.Meta_AuthorEmailId <> "" AndAlso GpxMeta.Save.Meta_AuthorEmailDomain <> "" Then
                            writer.WriteStartElement("email")
                            writer.WriteAttributeString("id", GpxMeta.Save.Meta_AuthorEmailId)
                            writer.WriteAttributeString("domain", GpxMeta.Save.Meta_AuthorEmailDomain)
                            writer.WriteEndElement()
                        End If
                        If GpxMeta.Save.Meta_AuthorLinkHref <> "" Then
                            writer.WriteStartElement("link")
                            writer.WriteAttributeString("href", GpxMeta.Save.Meta_AuthorLinkHref)
                            If GpxMeta.Save.Meta_AuthorLinkText <> "" Then
                                writer.WriteElementString("text", GpxMeta.Save.Meta_AuthorLinkText)
                            End If
                            writer.WriteEndElement()
                        End If
                        writer.WriteEndElement() 'author
                    End If
                    'Copyright
                    If GpxMeta.Save.Meta_CopyAuthor <> "" OrElse
 GpxMeta.Save.Meta_CopyYear <> "" OrElse
 GpxMeta.Save.Meta_CopyLicense <> "" Then
                        writer.WriteStartElement("copyright")
                        If GpxMeta.Save.Meta_CopyAuthor <> "" Then
                            writer.WriteAttributeString("author", GpxMeta.Save.Meta_CopyAuthor)
                        End If
                        If GpxMeta.Save.Meta_CopyYear <> "" Then
                            writer.WriteElementString("year", GpxMeta.Save.Meta_CopyYear)
                        End If
                        If GpxMeta.Save.Meta_CopyLicense <> "" Then
                            writer.WriteElementString("license", GpxMeta.Save.Meta_CopyLicense)
                        End If
                        writer.WriteEndElement() 'copyright
                    End If
                    If GpxMeta.Save.Meta_LinkHref <> "" Then
                        writer.WriteStartElement("link")
                        writer.WriteAttributeString("href", GpxMeta.Save.Meta_LinkHref)
                        If GpxMeta.Save.Meta_LinkText <> "" Then
                            writer.WriteElementString("text", GpxMeta.Save.Meta_LinkText)
                        End If
                        writer.WriteEndElement() 'link
                    End If
                    If GpxMeta.Save.Meta_TimeUtc.HasValue Then
                        writer.WriteElementString(
                            "time",
                            GpxMeta.Save.Meta_TimeUtc.Value.ToUniversalTime().ToString("yyyy-MM-dd'T'HH:mm:ss.fff'Z'", Globalization.CultureInfo.InvariantCulture)
                            )
                    End If
                    If GpxMeta.Save.Meta_Keywords <> "" Then
                        writer.WriteElementString("keywords", GpxMeta.Save.Meta_Keywords)
                    End If
                    ' GPXファイル自体のバウンディングボックス
                    If GpxMeta.Save.Meta_BoundsAuto Then
                        If hasBoundPoint Then
                            writer.WriteStartElement("bounds")
                            writer.WriteAttributeString("minlat", boundMinLat.ToString(Globalization.CultureInfo.InvariantCulture))
                            writer.WriteAttributeString("minlon", boundMinLon.ToString(Globalization.CultureInfo.InvariantCulture))
                            writer.WriteAttributeString("maxlat", boundMaxLat.ToString(Globalization.CultureInfo.InvariantCulture))
                            writer.WriteAttributeString("maxlon", boundMaxLon.ToString(Globalization.CultureInfo.InvariantCulture))
                            writer.WriteEndElement()
                        End If
                    Else
                        writer.WriteStartElement("bounds")
                        writer.WriteAttributeString("minlat", GpxMeta.Save.Meta_BoundsMinLat.ToString(Globalization.CultureInfo.InvariantCulture))
                        writer.WriteAttributeString("minlon", GpxMeta.Save.Meta_BoundsMinLon.ToString(Globalization.CultureInfo.InvariantCulture))
                        writer.WriteAttributeString("maxlat", GpxMeta.Save.Meta_BoundsMaxLat.ToString(Globalization.CultureInfo.InvariantCulture))
                        writer.WriteAttributeString("maxlon", GpxMeta.Save.Meta_BoundsMaxLon.ToString(Globalization.CultureInfo.InvariantCulture))
                        writer.WriteEndElement()
                    End If
                    writer.WriteEndElement() ' metadata
                    '--------------------------------------------------
                    'Track
                    writer.WriteStartElement("trk")
                    writer.WriteStartElement("trkseg")
                    ' Second pass: rows whose Tag is not a T_GPX_LISTITEM are skipped but still
                    ' counted, so progress reaches the total.
                    Dim total As Integer = items.Count
                    Dim done As Integer = 0
                    For Each item In items
                        Dim r As frmMain.T_GPX_LISTITEM = TryCast(item.Tag, frmMain.T_GPX_LISTITEM)
                        If r Is Nothing Then
                            done += 1
                            ProgressHub.PROGRESS_UPDATEEX(done, total,
                            progressText, 5, False, "MAIN", False, 100)
                        Else
                            writer.WriteStartElement("trkpt")
                            ' Coordinates use invariant culture, so the decimal separator is a dot
                            ' whatever the user's locale.
                            writer.WriteAttributeString("lat", r.Latitude.ToString(Globalization.CultureInfo.InvariantCulture))
                            writer.WriteAttributeString("lon", r.Longitude.ToString(Globalization.CultureInfo.InvariantCulture))
                            ' NaN elevation is omitted; rows loaded without elevation carry 0
                            ' rather than NaN, so they are written as 0.
                            If Not Double.IsNaN(r.Elevation) Then
                                writer.WriteElementString("ele", r.Elevation.ToString(Globalization.CultureInfo.InvariantCulture))
                            End If
                            ' MinValue marks a row without time, and such rows get no time
                            ' element.
                            If r.TimeUtc <> DateTime.MinValue Then
                                writer.WriteElementString("time", r.TimeUtc.ToUniversalTime().ToString("yyyy-MM-dd'T'HH:mm:ss.fff'Z'", Globalization.CultureInfo.InvariantCulture))
                            End If
                            'Label
                            If Not String.IsNullOrEmpty(r.Label) Then
                                writer.WriteElementString("name", r.Label)
                            End If
                            'Description
                            If Not String.IsNullOrEmpty(r.Description) Then
                                writer.WriteElementString("desc", r.Description)
                            End If

                            '@@@250509
                            'AppExtensions
                            '--------------------------------------------------
                            ' Extensions 出力フラグ判定
                            Dim hasHr As Boolean = (r.HR > 0 AndAlso r.HR <= 255)
                            Dim hasCadence As Boolean = (Not Double.IsNaN(r.Cadence) AndAlso Not Double.IsInfinity(r.Cadence) AndAlso r.Cadence >= 0 AndAlso r.Cadence <= 255)
                            Dim hasAirTemp As Boolean = (Not Double.IsNaN(r.AirTemp) AndAlso Not Double.IsInfinity(r.AirTemp))
                            Dim hasPower As Boolean = (Not Double.IsNaN(r.Power) AndAlso Not Double.IsInfinity(r.Power) AndAlso r.Power >= 0 AndAlso r.Power <= 65535)
                            Dim hasSpeed As Boolean = (Not Double.IsNaN(r.Speed) AndAlso Not Double.IsInfinity(r.Speed) AndAlso r.Speed >= 0)
                            Dim hasCourse As Boolean = (Not Double.IsNaN(r.HeadingDeg) AndAlso Not Double.IsInfinity(r.HeadingDeg) AndAlso r.HeadingDeg >= 0 AndAlso r.HeadingDeg < 360)
                            Dim hasDistance As Boolean = (Not Double.IsNaN(r.Distance) AndAlso Not Double.IsInfinity(r.Distance))
                            Dim hasSlope As Boolean = (Not Double.IsNaN(r.Slope) AndAlso Not Double.IsInfinity(r.Slope))
                            ' With extended False no extensions element is written, so HR,
                            ' cadence, air temperature, power, speed, course, distance and slope
                            ' do not reach the file.
                            If extended Then
                                If hasHr OrElse hasCadence OrElse hasAirTemp OrElse hasPower OrElse hasSpeed OrElse hasCourse OrElse hasDistance OrElse hasSlope Then
                                    'Extension header
                                    writer.WriteStartElement("extensions")
                                    ' Heart rate, cadence, air temperature, speed and course share
                                    ' the v2 TrackPointExtension block. Distance and slope get
                                    ' their own block and power a PowerExtension block, matching
                                    ' what ParseGpxSensorExtensions and the first power path read.
                                    If hasHr OrElse hasCadence OrElse hasAirTemp OrElse hasSpeed OrElse hasCourse Then
                                        writer.WriteStartElement("gpxtpx", "TrackPointExtension", NS_GARMIN_TPX_V2)
                                        If hasAirTemp Then
                                            ' Format R keeps enough digits for the double to parse
                                            ' back to the same value.
                                            writer.WriteElementString("gpxtpx", "atemp", NS_GARMIN_TPX_V2, r.AirTemp.ToString("R", Globalization.CultureInfo.InvariantCulture))
                                        End If
                                        If hasHr Then
                                            writer.WriteElementString("gpxtpx", "hr", NS_GARMIN_TPX_V2, r.HR.ToString(Globalization.CultureInfo.InvariantCulture))
                                        End If
                                        If hasCadence Then
                                            ' Cadence and power are rounded to integers by CInt,
                                            ' which rounds halves to even (90.5 gives 90, 91.5
                                            ' gives 92), because the reader accepts only integer
                                            ' text for them.
                                            writer.WriteElementString("gpxtpx", "cad", NS_GARMIN_TPX_V2, CInt(r.Cadence).ToString(Globalization.CultureInfo.InvariantCulture))
                                        End If
                                        If hasSpeed Then
                                            ' Speed is held in km/h and written in m/s, so 18 km/h
                                            ' is written as 5.
                                            writer.WriteElementString("gpxtpx", "speed", NS_GARMIN_TPX_V2, (r.Speed / 3.6).ToString("R", Globalization.CultureInfo.InvariantCulture))
                                        End If
                                        If hasCourse Then
                                            writer.WriteElementString("gpxtpx", "course", NS_GARMIN_TPX_V2, r.HeadingDeg.ToString("R", Globalization.CultureInfo.InvariantCulture))
                                        End If
                                        writer.WriteEndElement() 'gpxtpx:TrackPointExtension
                                    End If
                                    If hasDistance OrElse hasSlope Then
                                        writer.WriteStartElement("tgx", "TrackPointExtension", NS_TGX_TPX_V1)
                                        If hasDistance Then
                                            writer.WriteElementString("tgx", "distance", NS_TGX_TPX_V1, r.Distance.ToString("R", Globalization.CultureInfo.InvariantCulture))
                                        End If
                                        If hasSlope Then
                                            writer.WriteElementString("tgx", "slope", NS_TGX_TPX_V1, r.Slope.ToString("R", Globalization.CultureInfo.InvariantCulture))
                                        End If
                                        writer.WriteEndElement() 'tgx:TrackPointExtension
                                    End If
                                    If hasPower Then
                                        writer.WriteStartElement("gpxpx", "PowerExtension", NS_GARMIN_POWER_V1)
                                        writer.WriteElementString("gpxpx", "PowerInWatts", NS_GARMIN_POWER_V1, CInt(r.Power).ToString(Globalization.CultureInfo.InvariantCulture))
                                        writer.WriteEndElement() 'gpxpx:PowerExtension
                                    End If
                                    writer.WriteEndElement() 'extensions
                                End If
                            End If
                            writer.WriteEndElement() 'trkpt
                            done += 1
                            ProgressHub.PROGRESS_UPDATEEX(done, total,
                            progressText, 5, False, "MAIN", False, 100)
                        End If
                    Next
                    writer.WriteEndElement() ' trkseg
                    writer.WriteEndElement() ' trk
                    writer.WriteEndElement() ' gpx
                    writer.WriteEndDocument()
                End Using
            End Using

            ' File.Replace needs an existing target, so a new path uses Move. After either call
            ' the temp name no longer exists, so the Finally delete does nothing on success.
            If File.Exists(filePath) Then
                File.Replace(tempPath, filePath, Nothing)
            Else
                File.Move(tempPath, filePath)
            End If
        Finally
            Try
                If tempFileCreated AndAlso File.Exists(tempPath) Then File.Delete(tempPath)
            Finally
                ProgressHub.PROGRESS_END(progressText, False, "MAIN", False)
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Mode 0 keeps items whose number cell parses and lies in startNo..endNo inclusive, in list
    ''' order. Mode 1 keeps selected items with a numeric number cell and ignores the range. Any
    ''' other mode returns an empty list, which makes WriteGpxFile write a track with no points.
    ''' </summary>
    Private Function GetSaveTargetItemsFromListView(lv As ListView, mode As Integer, startNo As Integer, endNo As Integer) As List(Of ListViewItem)
        '--------------------------------------------------
        'Output From ListView
        '--------------------------------------------------
        Dim saveItems As New List(Of ListViewItem)()
        '--------------------------------------------------
        If mode = 0 Then
            For Each item As ListViewItem In lv.Items
                Dim measure As Integer
                If Integer.TryParse(item.SubItems(LVW_NO).Text, measure) Then
                    If measure >= startNo AndAlso measure <= endNo Then
                        saveItems.Add(item)
                    End If
                End If
            Next
            '--------------------------------------------------
        ElseIf mode = 1 Then
            For Each item As ListViewItem In lv.SelectedItems
                Dim measure As Integer
                If Integer.TryParse(item.SubItems(LVW_NO).Text, measure) Then
                    saveItems.Add(item)
                End If
            Next
            '--------------------------------------------------
        End If
        Return saveItems
    End Function


    ''' <summary>
    ''' Delegates to the CSV exporter with mode 0 or 1 passed through; other modes write nothing.
    ''' The progress text is set before the export and cleared after it.
    ''' </summary>
    Public Sub SaveCsvFromListView(lvw As ListView, filePath As String, mode As Integer, mainForm As frmMain, startNo As Integer, endNo As Integer)
        Dim progressText As String = "Saving CSV File..."
        ProgressHub.PROGRESS_UPDATE(0, progressText, False, "MAIN", False)
        Select Case mode
            Case 0
                ListViewCsvExporter.SaveListViewToCsv(lvw, filePath, 0, True, ","c, True, "utf-8", True, 0, -1, Nothing)
            Case 1
                ListViewCsvExporter.SaveListViewToCsv(lvw, filePath, 1, True, ","c, True, "utf-8", True, 0, -1, Nothing)
            Case Else
        End Select
        ProgressHub.PROGRESS_UPDATE(0, "", False, "MAIN", False)
    End Sub

    '@@@250514
    'SPD
    Private Function BuildHeading16FromNext(rows As IList(Of frmMain.T_GPX_LISTITEM), ByRef headingDeg As Double()) As String()
        ' Computes each row's heading toward the following row, returning 16-point labels and
        ' filling headingDeg with bearings in degrees. The last row, rows with a Nothing
        ' neighbour, and pairs whose coordinates differ by at most 1e-10 degrees on both axes get
        ' an empty label and NaN degrees. An empty or Nothing list gives two empty arrays.
        Dim n As Integer = If(rows Is Nothing, 0, rows.Count)
        ' An upper bound of -1 declares a zero-length array, which is how n = 0 yields empty
        ' results.
        Dim dir16(If(n > 0, n - 1, -1)) As String
        headingDeg = New Double(If(n > 0, n - 1, -1)) {}
        If n = 0 Then Return dir16

        For i As Integer = 0 To n - 1
            headingDeg(i) = Double.NaN
        Next

        For i As Integer = 0 To n - 2
            Dim a = rows(i)
            Dim b = rows(i + 1)
            If a Is Nothing OrElse b Is Nothing Then
                dir16(i) = String.Empty
                Continue For
            End If

            Dim dLat As Double = b.Latitude - a.Latitude
            Dim dLon As Double = b.Longitude - a.Longitude
            If Math.Abs(dLat) <= 1.0E-10 AndAlso Math.Abs(dLon) <= 1.0E-10 Then
                dir16(i) = String.Empty
                Continue For
            End If

            Dim brg As Double = CursorPinManager.BearingDegrees(a.Latitude, a.Longitude, b.Latitude, b.Longitude)
            dir16(i) = DegreesTo16Wind(brg)
            headingDeg(i) = brg
        Next
        dir16(n - 1) = String.Empty
        Return dir16
    End Function
    ''' <summary>
    ''' Recomputes headings for list rows startIndex..endIndex (endIndex -1 means the last row) and
    ''' writes them to both the row objects and the heading column. Every Tag must be a
    ''' T_GPX_LISTITEM or InvalidOperationException is thrown, and out-of-range indexes throw
    ''' ArgumentOutOfRangeException.
    ''' </summary>
    Public Sub AssignHeading16(lv As ListView, startIndex As Integer, endIndex As Integer, Optional tgt As String = "MAIN")
        If lv Is Nothing Then Throw New ArgumentNullException(NameOf(lv))
        If lv.Items.Count = 0 Then Exit Sub
        If lv.Columns.Count <= LVW_HEAD Then Throw New InvalidOperationException("LVW_HEAD column is missing")

        Dim itemCount As Integer = lv.Items.Count
        If startIndex < 0 OrElse startIndex >= itemCount Then Throw New ArgumentOutOfRangeException(NameOf(startIndex))
        Dim actualEnd As Integer = If(endIndex = -1, itemCount - 1, endIndex)
        If actualEnd < 0 OrElse actualEnd >= itemCount Then Throw New ArgumentOutOfRangeException(NameOf(endIndex))
        If startIndex > actualEnd Then Throw New ArgumentOutOfRangeException(NameOf(startIndex))

        ' The row before startIndex is also rewritten because its heading points at startIndex:
        ' start 5 and end 7 update rows 4 to 7. Headings are computed for the whole list, but only
        ' this window is written back.
        Dim calcStart As Integer = Math.Max(0, startIndex - 1)
        Dim calcEnd As Integer = actualEnd
        Dim progressText As String = "Calculating Headings"
        ProgressHub.PROGRESS_BEGIN(progressText, False, tgt, False)
        Dim rows As New List(Of frmMain.T_GPX_LISTITEM)(itemCount)
        For i As Integer = 0 To itemCount - 1
            Dim row As frmMain.T_GPX_LISTITEM = TryCast(lv.Items(i).Tag, frmMain.T_GPX_LISTITEM)
            If row Is Nothing Then Throw New InvalidOperationException($"lv.Items({i}).Tag is Nothing")
            rows.Add(row)
            ProgressHub.PROGRESS_UPDATEEX(i + 1, itemCount, progressText, 5, False, tgt, False, 100)
        Next

        Dim headingDeg() As Double = Nothing
        Dim heading16 As String() = BuildHeading16FromNext(rows, headingDeg)
        ProgressHub.PROGRESS_END(progressText, False, tgt, False)

        progressText = "Updating Heading GPX List"
        ProgressHub.PROGRESS_BEGIN(progressText, False, tgt, False)
        ListViewBoost.WithRedrawSuspended(lv, Sub()
                                                  For i As Integer = calcStart To calcEnd
                                                      Dim currentItem As ListViewItem = lv.Items(i)
                                                      Dim currentRow As frmMain.T_GPX_LISTITEM = TryCast(currentItem.Tag, frmMain.T_GPX_LISTITEM)
                                                      If currentRow Is Nothing Then Throw New InvalidOperationException($"lv.Items({i}).Tag is Nothing")
                                                      Dim currentHeading16 As String = heading16(i)
                                                      currentRow.Heading = currentHeading16
                                                      currentRow.HeadingDeg = headingDeg(i)
                                                      ' Only changed cell text is written, and the whole
                                                      ' loop runs with redraw suspended.
                                                      GpxSlope.SetSubItemTextIfChanged(currentItem, LVW_HEAD, currentHeading16)
                                                      ProgressHub.PROGRESS_UPDATEEX(i - calcStart + 1, calcEnd - calcStart + 1, progressText, 5, False, tgt, False, 100)
                                                  Next
                                              End Sub)
        ProgressHub.PROGRESS_END(progressText, False, tgt, False)
    End Sub


    ''' <summary>
    ''' Maps degrees to one of 16 labels in 22.5-degree sectors centred on multiples of 22.5. Adding
    ''' 11.25 shifts the sector edges: 350 becomes 1.25 and index 0, 100 becomes 111.25 and index 4,
    ''' and exactly 11.25 falls into index 1. NaN gives an empty string.
    ''' </summary>
    Public Function DegreesTo16Wind(ByVal deg As Double) As String
        If Double.IsNaN(deg) Then Return String.Empty
        Dim idx As Integer = CInt(Math.Floor(((deg + 11.25) Mod 360.0) / 22.5)) '0..15
        Return CursorPinManager.DIR_LABELS_16(idx)
    End Function
    ''' <summary>
    ''' Clones the rows at idx-1, idx and idx+1 (clamped to the list) into a small list, so
    ''' PostProcessDomain can run on it without touching the list view's objects. baseDistance is
    ''' returned as the previous row's Distance (0 at idx 0), along with idx's position in the small
    ''' list: 1 normally, 0 for the first row. Rows without a T_GPX_LISTITEM Tag become blank
    ''' placeholders so positions still line up.
    ''' </summary>
    Private Function BuildPartialRowsForIndex(
    ByVal lv As ListView,
    ByVal idx As Integer,
    ByRef baseDistance As Double,
    ByRef targetIndexInRows As Integer
) As List(Of frmMain.T_GPX_LISTITEM)
        Dim rows As New List(Of frmMain.T_GPX_LISTITEM)()
        baseDistance = 0.0
        targetIndexInRows = 0
        If lv Is Nothing OrElse idx < 0 OrElse idx > lv.Items.Count - 1 Then Return rows
        Dim prevIdx As Integer = Math.Max(0, idx - 1)
        Dim nextIdx As Integer = Math.Min(lv.Items.Count - 1, idx + 1)
        If prevIdx >= 0 Then
            Dim prevItem = TryCast(lv.Items(prevIdx).Tag, frmMain.T_GPX_LISTITEM)
            If prevItem IsNot Nothing AndAlso prevIdx < idx Then
                baseDistance = prevItem.Distance
            End If
        End If
        For i As Integer = prevIdx To nextIdx
            Dim it = TryCast(lv.Items(i).Tag, frmMain.T_GPX_LISTITEM)
            If it Is Nothing Then
                rows.Add(New frmMain.T_GPX_LISTITEM())
            Else
                'Clone
                rows.Add(CloneGpxItem(it))
            End If
            If i = idx Then targetIndexInRows = rows.Count - 1
        Next
        Return rows
    End Function

    ''' <summary>
    ''' Copies the listed fields into a new instance. Strings are shared references, and any field
    ''' not listed here keeps its default in the copy.
    ''' </summary>
    Friend Function CloneGpxItem(ByVal src As frmMain.T_GPX_LISTITEM) As frmMain.T_GPX_LISTITEM
        Return New frmMain.T_GPX_LISTITEM() With {
        .TimeUtc = src.TimeUtc,
        .Latitude = src.Latitude,
        .Longitude = src.Longitude,
        .Elevation = src.Elevation,
        .Speed = src.Speed,
        .Distance = src.Distance,
        .Gap = src.Gap,
        .Slope = src.Slope,
        .Heading = src.Heading,
        .HeadingDeg = src.HeadingDeg,
        .HR = src.HR,
        .Cadence = src.Cadence,
        .Power = src.Power,
        .AirTemp = src.AirTemp,
        .RawSpeed = src.RawSpeed,
        .RawCourse = src.RawCourse,
        .Label = src.Label,
        .Description = src.Description,
        .MatchId = src.MatchId,
        .IsInterpolated = src.IsInterpolated
    }
    End Function

    ''' <summary>
    ''' Recomputes gap, distance, speed and heading for one list row from its neighbours, decides
    ''' whether the row starts a new segment, sets its slope and redraws its cells. For slope modes
    ''' other than raw, the slopes of the whole list are then recalculated. Rows not backed by a
    ''' T_GPX_LISTITEM are left alone.
    ''' </summary>
    Public Sub UpdateDerivedByLvwIndex(
        ByVal lv As ListView,
        ByVal idx As Integer,
        ByVal slopeMode As frmMain.T_SLOPEMODE,
        ByVal gapMeters As Double,
        ByVal timeGapSec As Double,
        ByVal mainForm As frmMain,
        Optional ByVal tz As TimeZoneInfo = Nothing
    )
        If lv Is Nothing OrElse idx < 0 OrElse idx > lv.Items.Count - 1 Then Exit Sub

        Dim it As ListViewItem = lv.Items(idx)
        Dim myItem As frmMain.T_GPX_LISTITEM = TryCast(it.Tag, frmMain.T_GPX_LISTITEM)
        If myItem Is Nothing Then Exit Sub

        Dim baseDistance As Double
        Dim targetIndexInRows As Integer
        ' PostProcessDomain runs on clones of up to three rows starting at baseDistance. The
        ' target row gets its gap from the previous row, distance = previous Distance + gap, speed
        ' from their times, and heading toward the next row.
        Dim rows As List(Of frmMain.T_GPX_LISTITEM) = BuildPartialRowsForIndex(lv, idx, baseDistance, targetIndexInRows)
        If rows Is Nothing OrElse rows.Count = 0 Then
            Exit Sub
        End If
        PostProcessDomain(rows, baseDistance, mainForm, SLOPE_PASS_SKIP, "MAIN")

        Dim derivedItem As frmMain.T_GPX_LISTITEM = rows(targetIndexInRows)
        'Rowdata 
        Dim updateRowItem As frmMain.T_GPX_LISTITEM = CloneGpxItem(myItem)
        ' Changes go into a clone of the row, not the live Tag object, and only the derived fields
        ' are taken from the local recalculation; ApplyToSubItems below receives the clone.
        updateRowItem.Gap = derivedItem.Gap
        updateRowItem.Distance = derivedItem.Distance
        updateRowItem.Speed = derivedItem.Speed
        updateRowItem.Heading = derivedItem.Heading
        updateRowItem.HeadingDeg = derivedItem.HeadingDeg

        'Slope専用パス
        Dim isHead As Boolean = False
        ' A row counts as a segment head when it has no previous row, when it lies more than
        ' gapMeters from the previous row (checked only if gapMeters > 0), or when more than
        ' timeGapSec has passed since the previous row (checked only if timeGapSec > 0 and both
        ' times are set).
        Dim prevRow As frmMain.T_GPX_LISTITEM = Nothing
        If idx - 1 >= 0 Then prevRow = TryCast(lv.Items(idx - 1).Tag, frmMain.T_GPX_LISTITEM)
        If prevRow Is Nothing Then
            isHead = True
        Else
            If gapMeters > 0 AndAlso GeoDistance.GetDistanceMeters(prevRow.Latitude, prevRow.Longitude, derivedItem.Latitude, derivedItem.Longitude) > gapMeters Then
                isHead = True
            End If
            If Not isHead AndAlso timeGapSec > 0.0 AndAlso prevRow.TimeUtc <> DateTime.MinValue AndAlso
                derivedItem.TimeUtc <> DateTime.MinValue AndAlso
                (derivedItem.TimeUtc - prevRow.TimeUtc).TotalSeconds > timeGapSec Then
                isHead = True
            End If
        End If

        '-----
        Dim reassignSlope As Boolean = True
        ' A head does not add the jump to the running distance. For example, a previous row at
        ' 1,500 m and this row 800 m away with gapMeters 500 keeps Distance at 1,500 m, with gap
        ' and speed 0. In raw slope mode its slope becomes 0.
        If isHead Then
            updateRowItem.Gap = 0.0
            updateRowItem.Distance = baseDistance
            updateRowItem.Speed = 0.0
            If slopeMode.idx = SLOPE_MODE_RAW Then
                updateRowItem.Slope = 0.0
                reassignSlope = False
            Else
                reassignSlope = True
            End If
        Else
            ' Raw slope needs only the previous and current rows, so it is computed on that
            ' two-row slice and the current row's entry is taken; the index is clamped to the
            ' result's length.
            If slopeMode.idx = SLOPE_MODE_RAW Then
                Dim s As Integer = Math.Max(0, targetIndexInRows - 1)
                Dim e As Integer = targetIndexInRows
                Dim seg As New List(Of frmMain.T_GPX_LISTITEM)()
                For k As Integer = s To e
                    seg.Add(rows(k))
                Next
                Dim ss() As Double = GpxSlope.AssignSlope_Calc(seg, SLOPE_MODE_RAW, 0, slopeMode.gap, 0, True, "MAIN")
                updateRowItem.Slope = ss(Math.Min(ss.Length - 1, e - s))
                reassignSlope = False
            Else
                reassignSlope = True
            End If
        End If
        ' Without a tz argument, the module-level myTimeZone is used for the time cells.
        Dim tzLocal As TimeZoneInfo = If(tz IsNot Nothing, tz, myTimeZone)
        GpxListViewRegister.ApplyToSubItems(it, updateRowItem, reassignSlope, False, tzLocal)
        If slopeMode.idx <> SLOPE_MODE_RAW Then
            ' Non-raw slope modes depend on a window of rows, so after this row is updated the
            ' slope of the whole list is recalculated.
            GpxSlope.AssignSlope(lv, slopeMode.idx, slopeMode.win_siz, slopeMode.gap, slopeMode.distance, mainForm, "MAIN", -1)
        End If
    End Sub
    ''' <summary>
    ''' After rows are appended, the row before the new head is refreshed first because its heading
    ''' must now point at the new row, and then the head itself. The time-gap test is off (0) here,
    ''' so only slopeMode.gap can mark the new row as a head.
    ''' </summary>
    Public Sub UpdateDerivedAtAppendHead(ByVal lv As ListView, ByVal newHeadIndex As Integer, ByVal slopeMode As frmMain.T_SLOPEMODE, ByVal mainForm As frmMain)
        If lv Is Nothing Then Exit Sub
        If newHeadIndex > 0 Then
            UpdateDerivedByLvwIndex(lv, newHeadIndex - 1, slopeMode, slopeMode.gap, 0, mainForm)
        End If
        UpdateDerivedByLvwIndex(lv, newHeadIndex, slopeMode, slopeMode.gap, 0, mainForm)
    End Sub
    ''' <summary>
    ''' Rebuilds MasterRows from the list view, skipping rows without a T_GPX_LISTITEM Tag and rows
    ''' marked interpolated, so view-only interpolation never becomes master data. Each kept row is
    ''' cloned with IsInterpolated cleared. MasterRows must already exist, because it is cleared
    ''' here, not created.
    ''' </summary>
    Public Sub CommitMasterRowsFromLvwGpx(
    ByVal lvw As ListView,
    ByVal mainForm As frmMain,
    Optional ByVal rebuildTags As Boolean = False
)
        If lvw Is Nothing OrElse mainForm Is Nothing Then Exit Sub
        If rebuildTags Then
            MapTagManualBridge.BuildRowTagsFromLvw(lvw)
        End If

        mainForm.MasterRows.Clear()
        For Each lvi As ListViewItem In lvw.Items
            Dim r As frmMain.T_GPX_LISTITEM = TryCast(lvi.Tag, frmMain.T_GPX_LISTITEM)
            If r Is Nothing OrElse r.IsInterpolated Then
                '----
                Continue For
                '----
            End If
            Dim c As frmMain.T_GPX_LISTITEM = CloneGpxItem(r)
            '----
            c.IsInterpolated = False
            mainForm.MasterRows.Add(c)
        Next
    End Sub
    ''' <summary>
    ''' Recomputes gap, distance from 0, speed and heading over all master rows in place; slope is
    ''' skipped.
    ''' </summary>
    Public Sub RecalcMasterRows(ByVal mainForm As frmMain)
        If mainForm Is Nothing OrElse mainForm.MasterRows Is Nothing OrElse mainForm.MasterRows.Count = 0 Then Exit Sub
        PostProcessDomain(mainForm.MasterRows, 0.0, mainForm, SLOPE_PASS_SKIP, "MAIN")
    End Sub
    ''' <summary>
    ''' Rebuilds ViewRows from MasterRows with the current interpolation settings and replaces the
    ''' list view contents, capped by the count from LicenseManager.GetCount. Because mode 3 is
    ''' used, existing items never count toward the cap, and a negative count renders every row.
    ''' </summary>
    Public Sub RefreshViewRowsAndRender(
    ByVal lvw As ListView,
    ByVal tz As TimeZoneInfo,
    ByVal mainForm As frmMain,
    Optional ByVal BlankSlope As Boolean = False,
    Optional ByVal doRecalc As Boolean = True,
    Optional ByVal recalcSpeed As Boolean = True
)
        Dim limit As Integer = LicenseManager.GetCount()
        If lvw Is Nothing OrElse mainForm Is Nothing Then Exit Sub
        mainForm.ViewRows = GpxViewBuilder.BuildViewRows(mainForm.MasterRows, mainForm.ViewInterpEnabled, mainForm.ViewInterpMultiply)
        ' A True result also covers a cap of 0, where nothing is shown; the message then reports
        ' the requested and displayed counts.
        If RenderListViewFromDomain(mainForm.ViewRows, lvw, 3, tz, mainForm, BlankSlope, limit) Then
            '----
            CM.ErrMsg("The number of points displayed is limited by your license." & vbCrLf &
                       $"Limit : {limit} / Requested : {mainForm.ViewRows.Count} / Displayed : {lvw.Items.Count}", "")
            '----
        End If
        ' With the recalc menu unchecked, speed and the other flags tied to that menu are passed
        ' as False. The positional flags follow RecalcGpxListView's parameter order, and the
        ' current slope parameters are passed as a nullable copy.
        If doRecalc Then
            Dim recalcW As Boolean = mainForm.mnuEditReCalc.Checked
            GpxListViewCalc.RecalcGpxListView(
            lvw,
            0,
            -1,
            True,
            If(recalcW, recalcSpeed, False),
            recalcW,
            True,
            recalcW,
            recalcW,
            New frmMain.T_SLOPEMODE?(mainForm.prmSlope),
            mainForm,
            "MAIN",
            False
        )
        End If
    End Sub
    ''' <summary>
    ''' Loads a track for map display without touching MasterRows or the list view. An empty path or
    ''' missing file gives an empty list. Rows get distance from 0, speed and heading, but slope is
    ''' not recalculated, and progress is reported under the MAP target.
    ''' </summary>
    Public Function LoadTrackRowsForGhost(filePath As String, Optional limit As Integer = -1) As List(Of frmMain.T_GPX_LISTITEM)
        Dim rows As New List(Of frmMain.T_GPX_LISTITEM)()
        If filePath = "" OrElse Not IO.File.Exists(filePath) Then Return rows
        ' Like LoadGpxToListView, this path backs up GpxMeta.Load, which LoadGpxToDto
        ' replaces on success, and restores it afterwards.
        Dim metaBackup As GpxMeta.T_GPX_META = GpxMeta.Load
        Dim dto As GpxFileDto = LoadGpxToDto(filePath, limit, "MAP")
        GpxMeta.Load = metaBackup
        If dto Is Nothing Then Return rows
        rows = GpxDtoToDomainRows(dto, "MAP")
        If rows Is Nothing Then Return New List(Of frmMain.T_GPX_LISTITEM)
        PostProcessDomain(rows, 0.0, Nothing, SLOPE_PASS_SKIP, "MAP")
        Return rows
    End Function

    '<----------------------------------------------------------------------------------------------------
    Public Class GpxFileDto
        ''' <summary>
        ''' The parsed file returned by LoadGpxToDto. Tracks keeps the file's track and segment
        ''' nesting, which GpxDtoToDomainRows later flattens.
        ''' </summary>
        Public Version As String
        Public Creator As String
        Public MetadataName As String
        Public Tracks As List(Of GpxTrackDto)

        Public Property IsTruncated As Boolean                     ' Limit到達で早期終了
        Public Property TruncatedLimit As Integer                  ' どのLimit値に達したか
        ''' <summary>
        ''' Number of points parsed across all tracks before any cut-off.
        ''' </summary>
        Public Property LoadedPointCount As Integer
    End Class

    ''' <summary>
    ''' These structures hold lists, so copying one copies only the list reference, and points added
    ''' through a copy show up in the original.
    ''' </summary>
    Public Structure GpxTrackDto
        Public Name As String
        Public Segments As List(Of GpxSegmentDto)
    End Structure

    Public Structure GpxSegmentDto
        Public Points As List(Of GpxPointDto)
    End Structure

    ''' <summary>
    ''' One track point as read. Ele and the nullable sensor fields are empty when absent, HR is 0
    ''' when absent, and TimeRaw keeps the original text for a second parse.
    ''' </summary>
    Public Structure GpxPointDto
        Public Lat As Double
        Public Lon As Double
        Public Ele As Double?
        Public TimeRaw As String

        Public Name As String
        Public Desc As String
        Public Extensions As Dictionary(Of String, String)
        ' Garmin / TGX TrackPointExtension
        Public HR As Integer
        Public Cadence As Double?
        Public Power As Double?
        Public AirTemp As Double?
        Public Speed As Double?
        Public Course As Double?
        Public Distance As Double?
        Public Slope As Double?
    End Structure

End Module
