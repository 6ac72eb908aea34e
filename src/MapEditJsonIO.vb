' Saves and loads a set of map-edit points as a versioned JSON document: the rows of a ListView
' plus a start item and an end item held in frmMap.hdft. Saving reads each row's displayed text
' into MapEditDto objects and rounds them into MapEditDtoSer with UTC time strings. It then
' serializes them with System.Text.Json and writes through a temporary file that replaces the
' target. Loading checks FileType, Version and Mode with JsonDocument, deserializes, converts back
' with coordinate range checks and builds every ListView item before changing the UI. A separate
' path turns a Newtonsoft JObject into a MapEditFile, and MapEditDTOListViews pushes a MapEditFile
' into the ListView and boundaries by routing rows through a JArray keyed by column names.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports Newtonsoft.Json.Linq
Imports System.Text.Json

Public Module MapEditJsonIO

    ''' <summary>
    ''' Written into every saved file and compared ordinally, with case, by
    ''' TryDeserializeMapEditJson; ConvertSerToDomain also substitutes it when a loaded FileType is
    ''' blank.
    ''' </summary>
    Public Const FILETYPE_MAPEDIT As String = "TurboGPX.MapEdit"
    ''' <summary>
    ''' The only schema version the header check accepts; a file with any other integer Version is
    ''' rejected before deserialization. ConvertSerToDomain and ConvertJObjectToMapEditDto fall back
    ''' to it when a version is zero or negative.
    ''' </summary>
    Public Const MAPEDIT_JSON_VERSION As Integer = 1

    ''' <summary>
    ''' Save format: UTC with millisecond precision and a literal Z. ParseJsonTimeToUtcOrMin tries
    ''' it first.
    ''' </summary>
    Private Const FMT_TIME_JSON_UTC As String = "yyyy-MM-dd'T'HH:mm:ss.fff'Z'"
    ''' <summary>
    ''' Same layout without the Z. It is accepted only on load and read as a time in myTimeZone, or
    ''' in the local zone when that is Nothing.
    ''' </summary>
    Private Const ISO_TIME_LOCAL As String = "yyyy-MM-dd'T'HH:mm:ss.fff"

    ''' <summary>
    ''' Key name for file type identification (TurboGPX.MapEdit).
    ''' </summary>
    Public Const KEY_FILETYPE As String = "FileType"

    ''' <summary>
    ''' Key name for schema version (MAPEDIT_JSON_VERSION).
    ''' </summary>
    Public Const KEY_VERSION As String = "Version"

    ''' <summary>
    ''' Key name for JSON save mode (must be "Edit").
    ''' </summary>
    Public Const KEY_MODE As String = "Mode"

    ''' <summary>
    ''' Key name for the Start Point section in the JSON data.
    ''' </summary>
    Public Const KEY_HEADER As String = "StartPoint"

    ''' <summary>
    ''' Key name for the Way Point (Items) section in the JSON data.
    ''' </summary>
    Public Const KEY_ITEMS As String = "Items"

    ''' <summary>
    ''' Key name for the End Point section in the JSON data.
    ''' </summary>
    Public Const KEY_FOOTER As String = "EndPoint"

    ''' <summary>
    ''' Key for the sorted list of selected row positions, read by the Newtonsoft path; the
    ''' System.Text.Json path gets the same name from the MapEditFileSer property.
    ''' </summary>
    Public Const KEY_SELECTED_INDEXES As String = "SelectedIndexes"


    ''' <summary>
    ''' Collects the rows, both boundary items and the selection first, then serializes and writes.
    ''' Any failure returns False after showing a message, so callers need only check the result.
    ''' The version argument is written unchanged, and the loader accepts only MAPEDIT_JSON_VERSION.
    ''' </summary>
    Public Function SaveMapEditToJson(ByVal filePath As String, ByVal version As Integer, ByVal lvw As ListView, ByVal mapForm As frmMap) As Boolean

        If String.IsNullOrWhiteSpace(filePath) Then
            ErrMsg("MapEdit JSON path is empty", "") : Return False
        End If

        ' Declared outside the Try so the Finally block can remove a leftover temporary file after
        ' a failed write or rename.
        Dim tmpPath As String = Nothing
        Dim tmpCreated As Boolean = False

        Try
            Dim mapEdits As List(Of MapEditJsonIO.MapEditDto) = BuildRowsFromListView(lvw)
            ' Each boundary is a single hdft item, so each of these lists holds zero or one entry.
            Dim startPoints As List(Of MapEditJsonIO.MapEditDto) = BuildBoundaryFromHdftDto(mapForm, EDIT_SET_START)
            Dim endPoints As List(Of MapEditJsonIO.MapEditDto) = BuildBoundaryFromHdftDto(mapForm, EDIT_SET_END)
            ' Positions are absolute indexes in the list at save time; on load they are offset by
            ' the number of rows already present.
            Dim selectedIndexes As List(Of Integer) = BuildSelectedIndexesFromListView(lvw)

            Dim dto = New MapEditJsonIO.MapEditFileSer With {
                .FileType = FILETYPE_MAPEDIT,
                .Version = version,
                .Mode = "Edit"
            }
            ' The If guard writes an empty array should a list be Nothing, so StartPoint, Items
            ' and EndPoint always appear in the output. ConvertAll maps each row through ToSer,
            ' which rounds the numbers and formats the time.
            dto.StartPoint = If(startPoints, New List(Of MapEditJsonIO.MapEditDto)()).ConvertAll(AddressOf ToSer)
            dto.Items = If(mapEdits, New List(Of MapEditJsonIO.MapEditDto)()).ConvertAll(AddressOf ToSer)
            dto.EndPoint = If(endPoints, New List(Of MapEditJsonIO.MapEditDto)()).ConvertAll(AddressOf ToSer)
            dto.SelectedIndexes = selectedIndexes

            ' A Nothing naming policy keeps the PascalCase property names. These must equal
            ' KEY_FILETYPE, KEY_VERSION and KEY_MODE because the loader's header check looks those
            ' keys up with exact case.
            Dim jsonOpt = New System.Text.Json.JsonSerializerOptions With {
                .WriteIndented = True,
                .PropertyNamingPolicy = Nothing
            }
            Dim jsonTxt = System.Text.Json.JsonSerializer.Serialize(dto, jsonOpt)

            ' ----- temp file in the same directory provided by filePath (no fallback) -----
            Dim dirPath As String = Path.GetDirectoryName(Path.GetFullPath(filePath))  ' If the directory structure is unexpected, it will fail rather than falling back
            ' The temporary file sits in the target's directory so the later Replace or Move stays
            ' on one volume. CreateNew fails rather than overwrite an existing file with the same
            ' random name.
            tmpPath = Path.Combine(dirPath, Path.GetRandomFileName())

            Using fs = New FileStream(tmpPath, FileMode.CreateNew, FileAccess.Write, FileShare.None)
                ' Set only after CreateNew succeeds, so the Finally block never deletes a file
                ' this call did not create.
                tmpCreated = True
                ' UTF-8 without a byte-order mark; the loader reads with the same encoding.
                Using sw = New StreamWriter(fs, New UTF8Encoding(encoderShouldEmitUTF8Identifier:=False))
                    sw.Write(jsonTxt)
                End Using
            End Using

            ' File.Replace needs an existing destination, hence the split: replace the target when
            ' it exists, otherwise rename the temporary file into place.
            If File.Exists(filePath) Then
                ' Passing Nothing as the backup path means no backup copy of the old file is kept.
                File.Replace(tmpPath, filePath, Nothing) ' Atomic within the same directory
            Else
                File.Move(tmpPath, filePath)
            End If

            Return True

        Catch ex As Exception
            ErrMsg($"Failed to save MapEdit JSON{vbCrLf}File: {filePath}{vbCrLf}{ex.Message}", "")
            Return False
        Finally
            ' After a successful Replace or Move the temporary path no longer exists, so this only
            ' deletes something when writing or renaming failed.
            If tmpCreated AndAlso File.Exists(tmpPath) Then File.Delete(tmpPath)
        End Try

    End Function


    ' ============================================================
    '  ListView -> DTO
    ' ============================================================
    Private Function BuildRowsFromListView(lvw As ListView) As List(Of MapEditJsonIO.MapEditDto)
        ' An empty or Nothing ListView yields an empty list, which saves as an empty Items array.
        Dim list As New List(Of MapEditJsonIO.MapEditDto)()
        If lvw Is Nothing OrElse lvw.Items.Count = 0 Then Return list

        For Each it As ListViewItem In lvw.Items
            ' If Tag is Nothing or another type, TryCast leaves tg Nothing. The fallback time then
            ' becomes DateTime.MinValue, which saves as an empty Time string.
            Dim tg As frmMain.T_GPX_LISTITEM = TryCast(it.Tag, frmMain.T_GPX_LISTITEM)

            ' Subitem Time is the "latest reflection", and fall back to Tag only when parsing fails.
            Dim utcTime As DateTime = ParseLocalTimeToUtc(GetTxt(it, LVW_TIME), Nothing,
                                                          If(tg Is Nothing, DateTime.MinValue, tg.TimeUtc))

            ' Every numeric field is parsed from the text the row displays, so saved values carry
            ' the display precision. Text that does not parse is stored as 0 and does not fail the
            ' save.
            Dim r As New MapEditJsonIO.MapEditDto With {
                .No = SafeInt(GetTxt(it, LVW_NO)),
                .Time = utcTime,                 ' UTC for storage; JSON output remains RFC3339 with Z
                .Latitude = SafeDbl(GetTxt(it, LVW_LATI)),
                .Longitude = SafeDbl(GetTxt(it, LVW_LONG)),
                .Elevation = SafeDbl(GetTxt(it, LVW_ELEV)),
                .Speed = SafeDbl(GetTxt(it, LVW_SPED)),
                .Distance = SafeDbl(GetTxt(it, LVW_DIST)),
                .Gap = SafeDbl(GetTxt(it, LVW_DGAP)),
                .Slope = SafeDbl(GetTxt(it, LVW_SLOP)),
                .Heading = GetTxt(it, LVW_HEAD),
                .Label = GetTxt(it, LVW_LABL),
                .Description = GetTxt(it, LVW_DESC)
            }
            list.Add(r)
        Next

        Return list
    End Function


    ''' <summary>
    ''' Load a MapEdit JSON file into the parent ListView and frmMap.hdft[0], [1]
    ''' </summary>
    Public Function LoadMapEditFromJson(ByVal filePath As String,
                                        ByVal lvw As ListView,
                                        ByVal mapForm As frmMap,
                                        Optional ByVal tzone As TimeZoneInfo = Nothing,
                                        Optional ByVal mode As Integer = 0) As Boolean

        ' Loading runs in two phases. File validation and item construction come first, and only
        ' then is the UI modified, so a bad file or a throwing CreateItem leaves the ListView and
        ' boundaries as they were. Mode 3 replaces all rows; any other mode appends to the
        ' existing rows.
        Dim mf As MapEditJsonIO.MapEditFile = Nothing
        Dim errText As String = ""

        ' The expected Mode "Edit" is the value SaveMapEditToJson writes; the comparison is
        ' trimmed and case-insensitive.
        If Not TryLoadMapEditFileFromPath(filePath, mf, errText, "Edit") Then
            If errText <> "" Then
                ErrMsg(errText, "")
            End If
            Return False
        End If

        ' Checked before any item is built or the ListView touched, so a missing form changes
        ' nothing.
        If mapForm Is Nothing Then
            ErrMsg("Map form is null", "")
            Return False
        End If

        Dim newItems As New List(Of ListViewItem)()
        Dim startItem As ListViewItem = Nothing
        Dim endItem As ListViewItem = Nothing

        ' Rows already in the list count toward the license limit unless mode 3 clears them. With
        ' a limit of 500 and 450 existing rows, append mode gives available = 50, while mode 3
        ' gives 500. A negative limit means no limit.
        Dim baseIndex As Integer = If(mode = 3, 0, lvw.Items.Count)
        Dim limit As Integer = LicenseManager.GetEditCount()
        Dim available As Integer = If(limit < 0, Integer.MaxValue, Math.Max(0, limit - baseIndex))

        ' Build all items first so that the current state is untouched on failure
        Try
            Dim pointNo As Long = 0
            For Each rd As MapEditJsonIO.MapEditDto In mf.Items
                ' Items past the allowance are dropped here; the message at the end reports it
                ' after the load has finished.
                If newItems.Count >= available Then Exit For
                ' A positive stored No is kept; otherwise numbering continues from the previous
                ' row. Stored No values 0, 0, 7, 0 give 1, 2, 7, 8.
                pointNo = If(rd.No > 0, rd.No, pointNo + 1)
                newItems.Add(GpxListViewRegister.CreateItem(ToGpxItem(rd), pointNo, tzone, False, False))
            Next

            ' Only the first entry of each boundary section is used. An empty section leaves the
            ' item Nothing, which clears that boundary below.
            If mf.StartPoint.Count > 0 Then
                startItem = GpxListViewRegister.CreateItem(ToGpxItem(mf.StartPoint(0)), mf.StartPoint(0).No, tzone, False, False)
            End If
            If mf.EndPoint.Count > 0 Then
                endItem = GpxListViewRegister.CreateItem(ToGpxItem(mf.EndPoint(0)), mf.EndPoint(0).No, tzone, False, False)
            End If
        Catch ex As Exception
            ErrMsg($"Failed to load MapEdit JSON{vbCrLf}{ex.Message}", "")
            Return False
        End Try

        ' BeginUpdate and EndUpdate sit in Try/Finally so the control is not left frozen if
        ' clearing or adding throws.
        lvw.BeginUpdate()
        Try
            If mode = 3 Then
                ' Mode 3 passes editOverlay along with resetting the ListView. Append mode passes
                ' Nothing in its place and keeps the existing rows.
                mapForm.ClearMapEdit(mapForm.dgvMapEdit, mapForm.editOverlay, mapForm.editOneOverlay)
                lvw.Items.Clear()
            Else
                mapForm.ClearMapEdit(mapForm.dgvMapEdit, Nothing, mapForm.editOneOverlay)
            End If

            ' Boundaries are replaced in every mode, including append. A boundary becomes Nothing
            ' when the file has no StartPoint or EndPoint entry.
            mapForm.hdft(EDIT_SET_START) = startItem
            mapForm.hdft(EDIT_SET_END) = endItem

            lvw.Items.AddRange(newItems.ToArray())
            ' Saved indexes are relative to the file's Items, so baseIndex shifts them past the
            ' rows that were already present. Indexes of rows dropped by the license limit fall
            ' outside the list and are skipped.
            RestoreSelectedIndexesToListView(lvw, mf.SelectedIndexes, baseIndex)
        Finally
            lvw.EndUpdate()
        End Try

        ' Reported after the truncated data is already in place; the function still returns True.
        If mf.Items.Count > available Then
            ErrMsg("The number of points is limited by your license." & vbCrLf & $"Limit : {limit}", "")
        End If

        Return True

    End Function


    ''' <summary>
    ''' Runs the file-level checks in order (path, existence, size) before reading, then hands the
    ''' text to TryDeserializeMapEditJson with header checking on. On failure mf stays Nothing and
    ''' errText holds the message for the caller to show.
    ''' </summary>
    Private Function TryLoadMapEditFileFromPath(ByVal filePath As String,
                                                ByRef mf As MapEditJsonIO.MapEditFile,
                                                ByRef errText As String,
                                                Optional ByVal expectedMode As String = Nothing) As Boolean
        mf = Nothing
        errText = ""

        If String.IsNullOrWhiteSpace(filePath) Then
            errText = "MapEdit JSON path is empty"
            Return False
        End If

        If Not File.Exists(filePath) Then
            errText = $"MapEdit JSON file not found{vbCrLf}{filePath}"
            Return False
        End If

        ' Size is checked before reading, so a file over the limit is never read into memory. The
        ' message covers both an empty file and one over JSON_MAX_FILE_KB.
        If Not FileCheckModule.IsFileSizeAllowed(filePath, FileCheckModule.JSON_MAX_FILE_KB) Then
            errText = $"MapEdit JSON file is empty or too large{vbCrLf}Maximum size: {FileCheckModule.JSON_MAX_FILE_KB} KB"
            Return False
        End If

        Try
            Dim jsonTxt As String = File.ReadAllText(filePath, New UTF8Encoding(False))
            Return TryDeserializeMapEditJson(jsonTxt, filePath, mf, errText, expectedMode, True)
        Catch ex As Exception
            errText = $"Failed to read MapEdit JSON{vbCrLf}File: {filePath}{vbCrLf}{ex.Message}"
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Validates the header with a read-only JsonDocument before binding, so a wrong file type,
    ''' version or mode gets a specific message instead of a generic binding error. Any exception is
    ''' caught and turned into errText with a False result, including malformed JSON and the range
    ''' errors FromSer throws.
    ''' </summary>
    Private Function TryDeserializeMapEditJson(ByVal json As String,
                                               ByVal sourceName As String,
                                               ByRef mf As MapEditJsonIO.MapEditFile,
                                               ByRef errText As String,
                                               Optional ByVal expectedMode As String = Nothing,
                                               Optional ByVal checkFileHeader As Boolean = True) As Boolean
        mf = Nothing
        errText = ""

        Try
            ' ----- header validation -----
            Using doc As JsonDocument = JsonDocument.Parse(json)
                Dim root As JsonElement = doc.RootElement
                Dim prop As JsonElement
                Dim fileTypeText As String = ""
                Dim modeText As String = ""
                Dim ver As Integer = 0

                ' An array or scalar root cannot hold the header keys, so it is rejected before
                ' any lookup.
                If root.ValueKind <> JsonValueKind.Object Then
                    errText = $"Failed to deserialize MapEdit JSON{vbCrLf}Source: {sourceName}"
                    Return False
                End If

                ' Header keys are looked up with exact case, while the later deserialization is
                ' case-insensitive. A file with "filetype" in lower case therefore fails here even
                ' though the binder would accept it.
                If checkFileHeader Then
                    If Not root.TryGetProperty(KEY_FILETYPE, prop) Then
                        errText = $"FileType is missing in MapEdit JSON{vbCrLf}Source: {sourceName}"
                        Return False
                    End If
                    ' A missing key, a null, the wrong JSON kind and the wrong value each get
                    ' their own message, so a damaged file can be told apart from a foreign one.
                    If prop.ValueKind = JsonValueKind.Null Then
                        errText = $"FileType is null in MapEdit JSON{vbCrLf}Source: {sourceName}"
                        Return False
                    End If
                    If prop.ValueKind <> JsonValueKind.String Then
                        errText = $"Invalid FileType in MapEdit JSON{vbCrLf}Source: {sourceName}{vbCrLf}Expected: {FILETYPE_MAPEDIT}{vbCrLf}Actual: {prop.ToString()}"
                        Return False
                    End If
                    fileTypeText = prop.GetString()
                    If fileTypeText Is Nothing Then
                        errText = $"FileType is null in MapEdit JSON{vbCrLf}Source: {sourceName}"
                        Return False
                    End If
                    If Not String.Equals(fileTypeText, FILETYPE_MAPEDIT, StringComparison.Ordinal) Then
                        errText = $"Invalid FileType in MapEdit JSON{vbCrLf}Source: {sourceName}{vbCrLf}Expected: {FILETYPE_MAPEDIT}{vbCrLf}Actual: {fileTypeText}"
                        Return False
                    End If

                    If Not root.TryGetProperty(KEY_VERSION, prop) Then
                        errText = $"Version is missing in MapEdit JSON{vbCrLf}Source: {sourceName}"
                        Return False
                    End If
                    If prop.ValueKind = JsonValueKind.Null Then
                        errText = $"Version is null in MapEdit JSON{vbCrLf}Source: {sourceName}"
                        Return False
                    End If
                    If prop.ValueKind <> JsonValueKind.Number Then
                        errText = $"Version is invalid in MapEdit JSON{vbCrLf}Source: {sourceName}{vbCrLf}Actual: {prop.ToString()}"
                        Return False
                    End If
                    ' Fails for a number that does not fit in Int32, reported with the same
                    ' message as a non-number.
                    If Not prop.TryGetInt32(ver) Then
                        errText = $"Version is invalid in MapEdit JSON{vbCrLf}Source: {sourceName}{vbCrLf}Actual: {prop.ToString()}"
                        Return False
                    End If
                    If ver <> MAPEDIT_JSON_VERSION Then
                        errText = $"MapEdit JSON version mismatch{vbCrLf}Source: {sourceName}{vbCrLf}Expected: {MAPEDIT_JSON_VERSION}{vbCrLf}Actual: {ver}"
                        Return False
                    End If
                End If

                ' Mode is checked only when a caller names one. Surrounding whitespace and letter
                ' case are ignored, so " edit " matches "Edit".
                If expectedMode IsNot Nothing Then
                    If Not root.TryGetProperty(KEY_MODE, prop) Then
                        errText = $"Mode is missing in MapEdit JSON{vbCrLf}Source: {sourceName}"
                        Return False
                    End If
                    If prop.ValueKind = JsonValueKind.Null Then
                        errText = $"Mode is null in MapEdit JSON{vbCrLf}Source: {sourceName}"
                        Return False
                    End If
                    If prop.ValueKind <> JsonValueKind.String Then
                        errText = $"Mode is invalid in MapEdit JSON{vbCrLf}Source: {sourceName}{vbCrLf}Actual: {prop.ToString()}"
                        Return False
                    End If
                    modeText = prop.GetString()
                    If modeText Is Nothing Then
                        errText = $"Mode is null in MapEdit JSON{vbCrLf}Source: {sourceName}"
                        Return False
                    End If
                    modeText = modeText.Trim()
                    If modeText = "" Then
                        errText = $"Mode is empty in MapEdit JSON{vbCrLf}Source: {sourceName}"
                        Return False
                    End If
                    If Not String.Equals(modeText, expectedMode, StringComparison.OrdinalIgnoreCase) Then
                        errText = $"Invalid Mode in MapEdit JSON{vbCrLf}Source: {sourceName}{vbCrLf}Expected: {expectedMode}{vbCrLf}Actual: {modeText}"
                        Return False
                    End If
                End If
            End Using

            ' ----- deserialize -----
            Dim jsonOpt = New JsonSerializerOptions With {
                .PropertyNamingPolicy = Nothing,
                .PropertyNameCaseInsensitive = True
            }
            ' Case-insensitive binding into MapEditFileSer. Missing sections come back as Nothing
            ' lists and missing numeric fields as 0, except Latitude and Longitude, which stay
            ' Nothing so FromSer can detect them.
            Dim ser As MapEditJsonIO.MapEditFileSer = System.Text.Json.JsonSerializer.Deserialize(Of MapEditJsonIO.MapEditFileSer)(json, jsonOpt)
            If ser Is Nothing Then
                errText = $"Failed to deserialize MapEdit JSON{vbCrLf}Source: {sourceName}"
                Return False
            End If

            ' Through FromSer, the first point with missing or out-of-range coordinates throws.
            ' The whole file then fails rather than loading part of it.
            mf = ConvertSerToDomain(ser)
            If mf Is Nothing Then
                errText = $"Failed to convert MapEdit JSON to DTO{vbCrLf}Source: {sourceName}"
                Return False
            End If

            Return True

        Catch ex As Exception
            errText = $"Failed to deserialize MapEdit JSON{vbCrLf}Source: {sourceName}{vbCrLf}{ex.Message}"
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Sets one boundary slot from the first DTO in the list. An empty or Nothing list leaves the
    ''' slot untouched rather than clearing it. A non-positive No is passed as 0, and no time zone
    ''' is given.
    ''' </summary>
    Public Sub SetBoundaryFromDtos(ByVal mapForm As frmMap, ByVal setKind As Integer, ByVal list As List(Of MapEditJsonIO.MapEditDto))
        If mapForm Is Nothing OrElse list Is Nothing OrElse list.Count = 0 Then Return

        Dim rd As MapEditJsonIO.MapEditDto = list(0)
        Dim item As ListViewItem = GpxListViewRegister.CreateItem(ToGpxItem(rd), If(rd.No > 0, rd.No, 0), Nothing, False, False)
        mapForm.hdft(setKind) = item
    End Sub


    ''' <summary>
    ''' No is not copied here; callers pass it separately to CreateItem. A Nothing DTO yields a
    ''' default item instead of an exception.
    ''' </summary>
    Private Function ToGpxItem(ByVal dto As MapEditJsonIO.MapEditDto) As frmMain.T_GPX_LISTITEM
        If dto Is Nothing Then Return New frmMain.T_GPX_LISTITEM()

        Return New frmMain.T_GPX_LISTITEM With {
            .TimeUtc = dto.Time,
            .Latitude = dto.Latitude,
            .Longitude = dto.Longitude,
            .Elevation = dto.Elevation,
            .Speed = dto.Speed,
            .Distance = dto.Distance,
            .Gap = dto.Gap,
            .Slope = dto.Slope,
            .Heading = dto.Heading,
            .Label = dto.Label,
            .Description = dto.Description
        }
    End Function


    ' Helpers (separate definitions of the same names to avoid conflicts with other files)
    Private Function GetTxt(it As ListViewItem, col As Integer) As String
        ' A row with fewer sub-items than the column index reads as empty text, which SafeInt and
        ' SafeDbl turn into 0.
        If it Is Nothing OrElse col >= it.SubItems.Count Then Return ""
        Return it.SubItems(col).Text
    End Function
    ''' <summary>
    ''' Never throws: blank or unparsable text, including values outside the Integer range, gives 0.
    ''' A bad No therefore looks the same as a missing one.
    ''' </summary>
    Private Function SafeInt(s As String) As Integer
        If String.IsNullOrWhiteSpace(s) Then Return 0
        Dim v As Integer
        If Integer.TryParse(s, v) Then Return v
        Return 0
    End Function
    ''' <summary>
    ''' Tries the invariant culture first, since numbers written by this module use a dot, then
    ''' falls back to the current culture's default parsing. Anything else returns 0.
    ''' </summary>
    Private Function SafeDbl(s As String) As Double
        If String.IsNullOrWhiteSpace(s) Then Return 0
        Dim d As Double
        If Double.TryParse(s, NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite Or
                          NumberStyles.AllowLeadingSign Or NumberStyles.AllowDecimalPoint Or
                          NumberStyles.AllowThousands Or NumberStyles.AllowExponent,
                          CultureInfo.InvariantCulture, d) Then Return d
        If Double.TryParse(s, d) Then Return d
        Return 0
    End Function

    Private Function ParseLocalDisplayTime(s As String) As DateTime
        If String.IsNullOrWhiteSpace(s) Then Return DateTime.MinValue
        If s.StartsWith("0001", StringComparison.OrdinalIgnoreCase) OrElse s.Contains("0001-01-01") Then Return DateTime.MinValue

        ' Expected format used by Parent GPX: "yyyy-MM-dd HH:mm:ss.fff"
        Dim v As DateTime
        If DateTime.TryParseExact(
            s, "yyyy-MM-dd HH:mm:ss.fff",
            CultureInfo.InvariantCulture,
            DateTimeStyles.None,
            v) Then
            ' Keep the value as local time (no conversion)
            Return DateTime.SpecifyKind(v, DateTimeKind.Local)
        End If

        ' Fallback：If parsing fails, assume a local time
        If DateTime.TryParse(s, v) Then
            If v.Kind = DateTimeKind.Utc Then
                Return TimeZoneInfo.ConvertTimeFromUtc(v, TimeZoneInfo.Local)
            End If
            Return DateTime.SpecifyKind(v, DateTimeKind.Local)
        End If

        ' If it can't be parsed, return MinValue
        Return DateTime.MinValue
    End Function
    ''' <summary>
    ''' Three tiers: first the Z format ToUtcJsonString writes, then the same layout without Z read
    ''' in myTimeZone or the local zone, then a general invariant parse that treats a zone-less
    ''' value as UTC. Blank or unparsable text returns DateTime.MinValue, matching the empty string
    ''' written for it.
    ''' </summary>
    Private Function ParseJsonTimeToUtcOrMin(s As String) As DateTime
        If String.IsNullOrWhiteSpace(s) Then Return DateTime.MinValue

        ' JSON format defined by this class: RFC3339 (UTC, Z suffix)
        Dim du As DateTime
        If DateTime.TryParseExact(
        s, FMT_TIME_JSON_UTC,
        CultureInfo.InvariantCulture,
        DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal,
        du) Then
            ' The returned value is in UTC (DB/application unified storage format)
            Return DateTime.SpecifyKind(du, DateTimeKind.Utc)
        End If

        ' Compatibility (assumed local time; convert to UTC before storing)
        Dim dl As DateTime
        If DateTime.TryParseExact(
        s, ISO_TIME_LOCAL,
        CultureInfo.InvariantCulture, DateTimeStyles.None, dl) Then
            ' Kind is reset to Unspecified so ConvertTimeToUtc accepts the value whatever the
            ' source zone is.
            Return TimeZoneInfo.ConvertTimeToUtc(
            DateTime.SpecifyKind(dl, DateTimeKind.Unspecified),
            If(myTimeZone, TimeZoneInfo.Local))
        End If

        ' Fallback ： Assume UTC if fails
        If DateTime.TryParse(s, CultureInfo.InvariantCulture,
                         DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal,
                         du) Then
            ' AdjustToUniversal already yields a Utc kind; this only guarantees it.
            Return If(du.Kind = DateTimeKind.Utc, du, DateTime.SpecifyKind(du, DateTimeKind.Utc))
        End If

        Return DateTime.MinValue
    End Function
    ' UTC DateTime → "yyyy-MM-dd'T'HH:mm:ss.fff'Z'" (short format for db.json)
    Private Function ToUtcJsonString(dt As DateTime) As String
        ' MinValue stands for "no time" and is written as an empty string, which
        ' ParseJsonTimeToUtcOrMin turns back into MinValue.
        If dt = DateTime.MinValue Then Return ""
        Dim u As DateTime
        ' Local and Unspecified kinds both end as UTC. Unspecified uses myTimeZone when it is set,
        ' so the result can differ from ToUniversalTime by that zone's offset from the machine's.
        If dt.Kind = DateTimeKind.Utc Then
            u = dt
        ElseIf dt.Kind = DateTimeKind.Local Then
            u = dt.ToUniversalTime()
        Else
            ' If it is Unspecified, assume it is local time
            u = TimeZoneInfo.ConvertTimeToUtc(dt, If(myTimeZone, TimeZoneInfo.Local))
        End If
        Return u.ToString(FMT_TIME_JSON_UTC, CultureInfo.InvariantCulture)
    End Function


    ''' <summary>
    ''' Builds the row in a throwaway ListView because AddRowsByCreateItem adds to a ListView, then
    ''' keeps a clone of the first item. The clone belongs to no ListView, so it can be stored in
    ''' hdft and later added elsewhere. Rows after the first are discarded.
    ''' </summary>
    Private Sub LoadBoundarySection(target As JArray, ByRef dst As ListViewItem)
        If target Is Nothing OrElse target.Count = 0 Then
            dst = Nothing
            Return
        End If
        ' Create a ListView for appending (AddRowsByCreateItem requires a ListView)
        Dim tmp As New ListView()
        tmp.BeginUpdate()
        AddRowsByCreateItem(tmp, target)
        tmp.EndUpdate()
        If tmp.Items.Count > 0 Then
            dst = DirectCast(tmp.Items(0).Clone(), ListViewItem)
        Else
            dst = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Reuses BuildRowsFromListView for a boundary item by cloning it into a disposable ListView,
    ''' because a ListViewItem can belong to only one ListView at a time. A missing form, an index
    ''' outside hdft or an empty slot gives an empty list, which saves as an empty section.
    ''' </summary>
    Private Function BuildBoundaryFromHdftDto(ByVal mapForm As frmMap, ByVal index As Integer) As List(Of MapEditJsonIO.MapEditDto)

        Dim list As New List(Of MapEditJsonIO.MapEditDto)()

        If mapForm Is Nothing OrElse mapForm.hdft Is Nothing Then Return list
        If index < 0 OrElse index >= mapForm.hdft.Length Then Return list

        Dim it As ListViewItem = mapForm.hdft(index)
        If it Is Nothing Then Return list

        Using lv As New ListView()
            Dim tmp = DirectCast(it.Clone(), ListViewItem)
            lv.Items.Add(tmp)
            list = BuildRowsFromListView(lv)
        End Using

        Return list

    End Function

    ''' <summary>
    ''' Reads the digit count from an "F&lt;n&gt;" format string: "F10" gives 10, "F2" gives 2, and
    ''' anything else, including "F" alone, gives 0.
    ''' </summary>
    Private Function DigitsFromFmt(fmt As String) As Integer
        If String.IsNullOrEmpty(fmt) Then Return 0
        If fmt.Length >= 2 AndAlso (fmt(0) = "F"c OrElse fmt(0) = "f"c) Then
            Dim n As Integer
            If Integer.TryParse(fmt.Substring(1), n) Then Return n
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Converts through Decimal so the JSON holds exactly the rounded digits rather than a binary
    ''' double expansion. Midpoints round away from zero, so 1.125 with "F2" becomes 1.13. A NaN or
    ''' a double beyond Decimal's range makes CDec throw, which fails the save through its Catch.
    ''' </summary>
    Private Function ToDec(value As Double, fmt As String) As Decimal
        Dim digits = DigitsFromFmt(fmt)
        Return Decimal.Round(CDec(value), digits, MidpointRounding.AwayFromZero)
    End Function

    ''' <summary>
    ''' Coordinates keep ten decimal places and the other measures two. Text fields pass through
    ''' unchanged, and Time becomes the Z string, or an empty string for MinValue.
    ''' </summary>
    Private Function ToSer(x As MapEditJsonIO.MapEditDto) As MapEditJsonIO.MapEditDtoSer
        Return New MapEditJsonIO.MapEditDtoSer With {
            .No = x.No,
            .Time = ToUtcJsonString(x.Time),
            .Latitude = ToDec(x.Latitude, "F10"),
            .Longitude = ToDec(x.Longitude, "F10"),
            .Elevation = ToDec(x.Elevation, "F2"),
            .Speed = ToDec(x.Speed, "F2"),
            .Distance = ToDec(x.Distance, "F2"),
            .Gap = ToDec(x.Gap, "F2"),
            .Slope = ToDec(x.Slope, "F2"),
            .Heading = x.Heading,
            .Label = x.Label,
            .Description = x.Description
        }
    End Function


    ''' <summary>
    ''' Reverse of ToSer for loading. It throws InvalidDataException, so a single bad point aborts
    ''' the whole load in TryDeserializeMapEditJson. Missing non-coordinate numbers arrive as 0.
    ''' </summary>
    Private Function FromSer(x As MapEditJsonIO.MapEditDtoSer) As MapEditJsonIO.MapEditDto
        ' When deserialising a map editing point item, latitude and longitude must be present and within the appropriate ranges.
        If x Is Nothing OrElse
       (Not x.Latitude.HasValue OrElse Not x.Longitude.HasValue) Then
            Throw New InvalidDataException("Latitude or Longitude is missing.")
        End If

        ' Bounds are inclusive, so a latitude of exactly 90 or a longitude of -180 is accepted.
        If x.Latitude.Value < -90D OrElse x.Latitude.Value > 90D OrElse
       x.Longitude.Value < -180D OrElse x.Longitude.Value > 180D Then
            Throw New InvalidDataException("Latitude or Longitude is out of range.")
        End If

        ' A Time string that matches none of the formats becomes MinValue rather than an error.
        Return New MapEditJsonIO.MapEditDto With {
        .No = x.No,
        .Time = ParseJsonTimeToUtcOrMin(x.Time),
        .Latitude = CDbl(x.Latitude.Value),
        .Longitude = CDbl(x.Longitude.Value),
        .Elevation = CDbl(x.Elevation),
        .Speed = CDbl(x.Speed),
        .Distance = CDbl(x.Distance),
        .Gap = CDbl(x.Gap),
        .Slope = CDbl(x.Slope),
        .Heading = x.Heading,
        .Label = x.Label,
        .Description = x.Description
    }
    End Function


    ''' <summary>
    ''' Fills defaults for a blank FileType, a non-positive Version and a null Mode, and treats each
    ''' missing point section as empty.
    ''' </summary>
    Private Function ConvertSerToDomain(mfs As MapEditJsonIO.MapEditFileSer) As MapEditJsonIO.MapEditFile
        Dim mf As New MapEditJsonIO.MapEditFile With {
            .FileType = If(String.IsNullOrWhiteSpace(mfs.FileType),
                           MapEditJsonIO.FILETYPE_MAPEDIT,
                           mfs.FileType),
            .Version = If(mfs.Version <= 0,
                          MapEditJsonIO.MAPEDIT_JSON_VERSION,
                          mfs.Version),
            .Mode = If(mfs.Mode, ""),
            .StartPoint = If(mfs.StartPoint, New List(Of MapEditJsonIO.MapEditDtoSer)()) _
                            .ConvertAll(AddressOf FromSer),
            .Items = If(mfs.Items, New List(Of MapEditJsonIO.MapEditDtoSer)()) _
                            .ConvertAll(AddressOf FromSer),
            .EndPoint = If(mfs.EndPoint, New List(Of MapEditJsonIO.MapEditDtoSer)()) _
                            .ConvertAll(AddressOf FromSer)
        }
        ' Runs after Items is converted so indexes past the loaded rows can be dropped.
        mf.SelectedIndexes = NormalizeSelectedIndexes(mfs.SelectedIndexes, mf.Items.Count)
        Return mf

    End Function


    ''' <summary>Convert Newtonsoft.Json.Linq.JObject (Parent GPX) to DTO (application use)</summary>
    Public Function ConvertJObjectToMapEditDto(appJObj As Newtonsoft.Json.Linq.JObject,
                                                 ByRef dto As MapEditJsonIO.MapEditFile,
                                                 ByRef errMsg As String) As Boolean
        ' Builds a MapEditFile from an already parsed Newtonsoft object. Unlike the file loader it
        ' checks neither FileType nor Mode and accepts any positive Version. A section key that is
        ' missing, or not an array, becomes an empty list.
        dto = Nothing
        errMsg = ""
        ' Input validation
        If appJObj Is Nothing Then
            errMsg = "App JSON object is null"
            Return False
        End If
        Try
            Dim mf As New MapEditJsonIO.MapEditFile()

            Dim tok As Newtonsoft.Json.Linq.JToken
            tok = appJObj(KEY_VERSION)
            If tok Is Nothing Then
                mf.Version = MAPEDIT_JSON_VERSION
            Else
                ' The token text is parsed, so a Version stored as the string "2" reads as 2.
                ' Anything unparsable or non-positive falls back to MAPEDIT_JSON_VERSION.
                Dim vInt As Integer = SafeInt(tok.ToString)
                If vInt <= 0 Then
                    mf.Version = MAPEDIT_JSON_VERSION
                Else
                    mf.Version = vInt
                End If
            End If

            tok = appJObj(KEY_MODE)
            If tok Is Nothing Then
                mf.Mode = ""
            Else
                mf.Mode = tok.ToString
            End If

            mf.StartPoint = ConvertJArrayRowsToMapEditDtoList(TryCast(appJObj(KEY_HEADER), Newtonsoft.Json.Linq.JArray))
            mf.Items = ConvertJArrayRowsToMapEditDtoList(TryCast(appJObj(KEY_ITEMS), Newtonsoft.Json.Linq.JArray))
            mf.EndPoint = ConvertJArrayRowsToMapEditDtoList(TryCast(appJObj(KEY_FOOTER), Newtonsoft.Json.Linq.JArray))
            ' These indexes are sorted but not range-checked or de-duplicated here;
            ' RestoreSelectedIndexesToListView skips those that land outside the list.
            mf.SelectedIndexes = ConvertJArrayToIntegerList(TryCast(appJObj(KEY_SELECTED_INDEXES), Newtonsoft.Json.Linq.JArray))
            dto = mf
            Return True
        Catch ex As Exception
            errMsg = $"Failed to convert App JSON to DTO{vbCrLf}{ex.Message}"
            dto = Nothing
            Return False
        End Try
    End Function

    ''' <summary>Convert JArray to MapEditDto (for app)</summary>
    Private Function ConvertJArrayRowsToMapEditDtoList(arr As Newtonsoft.Json.Linq.JArray) As List(Of MapEditJsonIO.MapEditDto)
        Dim result As New List(Of MapEditJsonIO.MapEditDto)()
        ' Elements that are not objects are skipped rather than failing the conversion.
        If arr Is Nothing Then Return result
        For Each jt As Newtonsoft.Json.Linq.JToken In arr
            Dim obj As Newtonsoft.Json.Linq.JObject = TryCast(jt, Newtonsoft.Json.Linq.JObject)
            If obj IsNot Nothing Then
                result.Add(ConvertJObjectRowToMapEditDto(obj))
            End If
        Next
        Return result
    End Function


    ''' <summary>Convert a JObject row (Parent GPX) to MapEditDto (for app)</summary>
    Private Function ConvertJObjectRowToMapEditDto(obj As Newtonsoft.Json.Linq.JObject) As MapEditJsonIO.MapEditDto
        ' Coordinates are strict, unlike the other numbers. An unparsable, NaN or out-of-range
        ' latitude or longitude throws, while the remaining numeric fields fall back to 0 through
        ' SafeDbl.
        Dim rd = New MapEditJsonIO.MapEditDto With {
        .No = SafeInt(ReadRowValue(obj, LVW_NO, "No")),
        .Time = ParseJsonTimeToUtcOrMin(ReadRowValue(obj, LVW_TIME, "Time"))
    }

        Dim lat As Double
        Dim lon As Double
        ' NumberStyles.Float with the invariant culture accepts text such as "35.5" or "-1e-3" but
        ' not thousands separators.
        If Not Double.TryParse(ReadRowValue(obj, LVW_LATI, "Latitude"), NumberStyles.Float, CultureInfo.InvariantCulture, lat) OrElse
       Not Double.TryParse(ReadRowValue(obj, LVW_LONG, "Longitude"), NumberStyles.Float, CultureInfo.InvariantCulture, lon) OrElse
       Double.IsNaN(lat) OrElse Double.IsNaN(lon) OrElse
       lat < -90.0 OrElse lat > 90.0 OrElse lon < -180.0 OrElse lon > 180.0 Then
            Throw New InvalidDataException("Invalid Latitude or Longitude.")
        End If
        rd.Latitude = lat
        rd.Longitude = lon

        rd.Elevation = SafeDbl(ReadRowValue(obj, LVW_ELEV, "Elevation"))
        rd.Speed = SafeDbl(ReadRowValue(obj, LVW_SPED, "Speed"))
        rd.Distance = SafeDbl(ReadRowValue(obj, LVW_DIST, "Distance"))
        rd.Gap = SafeDbl(ReadRowValue(obj, LVW_DGAP, "Gap"))
        rd.Slope = SafeDbl(ReadRowValue(obj, LVW_SLOP, "Slope"))

        rd.Heading = ReadRowValue(obj, LVW_HEAD, "Heading")
        rd.Label = ReadRowValue(obj, LVW_LABL, "Label")
        rd.Description = ReadRowValue(obj, LVW_DESC, "Description")
        Return rd
    End Function

    ''' <summary>
    ''' Each value is looked up first by the key ColName gives for the column index, then by the
    ''' plain property name, so rows keyed either way are read. A key absent under both gives "".
    ''' </summary>
    Private Function ReadRowValue(obj As Newtonsoft.Json.Linq.JObject, colIdx As Integer, propertyName As String) As String
        If obj Is Nothing Then Return ""

        Dim tok As Newtonsoft.Json.Linq.JToken = obj(ColName(colIdx))
        If tok Is Nothing AndAlso Not String.IsNullOrEmpty(propertyName) Then
            tok = obj(propertyName)
        End If
        If tok Is Nothing Then
            Return ""
        End If
        ' Numbers are formatted with the invariant culture so SafeDbl's invariant parse reads them
        ' back whatever the current culture is.
        If tok.Type = JTokenType.Float OrElse tok.Type = JTokenType.Integer Then
            Return DirectCast(tok, JValue).ToString(CultureInfo.InvariantCulture)
        End If
        Return tok.ToString
    End Function
    ''' <summary>
    ''' Copy DTO (MapEditFile) to parent ListView and frmMap.hdft[0], [1]
    ''' </summary>
    Public Function MapEditDTOListViews(ByVal dto As MapEditJsonIO.MapEditFile,
                                    ByVal lvw As ListView,
                                    ByVal mapForm As frmMap) As Boolean

        ' A Nothing DTO counts as success with nothing to load, but a Nothing form is a failure.
        ' Both boundary slots are cleared first, so a missing section leaves that boundary empty.
        If dto Is Nothing Then Return True
        If mapForm Is Nothing Then Return False

        ' Initialisation
        mapForm.hdft(EDIT_SET_START) = Nothing
        mapForm.hdft(EDIT_SET_END) = Nothing

        ' --- boundary 0 ----
        If dto.StartPoint IsNot Nothing AndAlso dto.StartPoint.Count > 0 Then
            ' The hdft array element is passed ByRef, so LoadBoundarySection writes the new item
            ' straight into the slot.
            LoadBoundarySection(RowsToJArray(dto.StartPoint), mapForm.hdft(EDIT_SET_START))
        End If

        ' --- hdftlvw ----
        If lvw IsNot Nothing AndAlso dto.Items IsNot Nothing AndAlso dto.Items.Count > 0 Then
            lvw.BeginUpdate()

            ' Rows are appended, never cleared, so the saved selection is shifted by the count
            ' before this load.
            Dim baseIndex As Integer = lvw.Items.Count
            ' The limit is compared against the whole list count, so rows already present use up
            ' the allowance. This path shows no message when rows are dropped.
            AddRowsByCreateItem(lvw, RowsToJArray(dto.Items), LicenseManager.GetEditCount())
            RestoreSelectedIndexesToListView(lvw, dto.SelectedIndexes, baseIndex)

            lvw.EndUpdate()
        End If

        ' --- boundary 1 ----
        If dto.EndPoint IsNot Nothing AndAlso dto.EndPoint.Count > 0 Then
            LoadBoundarySection(RowsToJArray(dto.EndPoint), mapForm.hdft(EDIT_SET_END))
        End If

        Return True

    End Function


    ''' <summary>
    ''' Turns DTOs into JObjects keyed by ColName so AddRowsByCreateItem and LoadBoundarySection can
    ''' read them through ReadStrByCol. The time goes through ToUtcJsonString here and is parsed
    ''' back on the other side.
    ''' </summary>
    Private Function RowsToJArray(rows As IEnumerable(Of MapEditJsonIO.MapEditDto)) As JArray
        Dim arr As New JArray()
        For Each rd In rows
            Dim o As New JObject()
            o.Add(ColName(LVW_NO), rd.No) ' No
            o.Add(ColName(LVW_TIME), ToUtcJsonString(rd.Time)) ' Time
            o.Add(ColName(LVW_LATI), rd.Latitude) ' Latitude
            o.Add(ColName(LVW_LONG), rd.Longitude) ' Longitude
            o.Add(ColName(LVW_ELEV), rd.Elevation) ' Elevation
            o.Add(ColName(LVW_SPED), rd.Speed) ' Speed
            o.Add(ColName(LVW_DIST), rd.Distance) ' Distance
            o.Add(ColName(LVW_DGAP), rd.Gap) ' Gap
            o.Add(ColName(LVW_SLOP), rd.Slope) ' Slope
            o.Add(ColName(LVW_HEAD), rd.Heading) ' Heading
            o.Add(ColName(LVW_LABL), rd.Label) ' Label
            o.Add(ColName(LVW_DESC), rd.Description) ' Description
            arr.Add(o)
        Next
        Return arr
    End Function

    ''' <summary>
    ''' Add rows to ListView
    ''' </summary>
    Private Sub AddRowsByCreateItem(lvw As ListView, arr As JArray, Optional maxCount As Integer = -1)
        ' Input validation
        If lvw Is Nothing OrElse arr Is Nothing Then Return

        ' The For Each casts each element to JObject, so a non-object element throws
        ' InvalidCastException; rows built by RowsToJArray are always objects.
        For Each jo As JObject In arr
            ' Limit check
            If maxCount >= 0 AndAlso lvw.Items.Count >= maxCount Then Exit For

            ' Set values into data structure
            Dim item As New frmMain.T_GPX_LISTITEM()
            item.TimeUtc = ParseJsonTimeToUtcOrMin(ReadStrByCol(jo, LVW_TIME))
            item.Latitude = SafeDbl(ReadStrByCol(jo, LVW_LATI))
            item.Longitude = SafeDbl(ReadStrByCol(jo, LVW_LONG))
            item.Elevation = SafeDbl(ReadStrByCol(jo, LVW_ELEV))
            item.Speed = SafeDbl(ReadStrByCol(jo, LVW_SPED))
            item.Distance = SafeDbl(ReadStrByCol(jo, LVW_DIST))
            item.Gap = SafeDbl(ReadStrByCol(jo, LVW_DGAP))
            item.Slope = SafeDbl(ReadStrByCol(jo, LVW_SLOP))
            item.Heading = ReadStrByCol(jo, LVW_HEAD)
            item.Label = ReadStrByCol(jo, LVW_LABL)
            item.Description = ReadStrByCol(jo, LVW_DESC)

            ' Set the No value
            Dim noValue As Long = SafeInt(ReadStrByCol(jo, LVW_NO))

            ' Generate Item and add it to ListView
            Dim newItem As ListViewItem = GpxListViewRegister.CreateItem(item, noValue, Nothing, False, False)
            lvw.Items.Add(newItem)

        Next

    End Sub

    ''' <summary>
    ''' Returns the current selection as ascending, non-negative positions. An unselected list
    ''' yields an empty array in the file.
    ''' </summary>
    Private Function BuildSelectedIndexesFromListView(ByVal lvw As ListView) As List(Of Integer)

        Dim list As New List(Of Integer)()
        If lvw Is Nothing Then Return list
        If lvw.SelectedIndices Is Nothing Then Return list
        If lvw.SelectedIndices.Count = 0 Then Return list

        For Each index As Integer In lvw.SelectedIndices
            If index < 0 Then Continue For
            list.Add(index)
        Next

        list.Sort()

        Return list

    End Function

    ''' <summary>
    ''' Tokens that do not parse as integers are dropped. Duplicates and negative values are kept,
    ''' and the result is sorted ascending.
    ''' </summary>
    Private Function ConvertJArrayToIntegerList(ByVal arr As JArray) As List(Of Integer)

        Dim list As New List(Of Integer)()
        If arr Is Nothing Then Return list

        For Each tok As JToken In arr
            Dim v As Integer
            If Integer.TryParse(tok.ToString(), v) Then
                list.Add(v)
            End If
        Next

        list.Sort()

        Return list

    End Function

    ''' <summary>
    ''' Keeps only indexes inside 0 to itemCount-1, once each, in ascending order. With itemCount 5,
    ''' the input 3, -1, 3, 9 gives just 3.
    ''' </summary>
    Private Function NormalizeSelectedIndexes(ByVal indexes As List(Of Integer), ByVal itemCount As Integer) As List(Of Integer)

        Dim list As New List(Of Integer)()
        If indexes Is Nothing Then Return list
        If itemCount <= 0 Then Return list

        For Each v As Integer In indexes
            If v < 0 OrElse v >= itemCount Then Continue For
            If list.Contains(v) Then Continue For
            list.Add(v)
        Next

        list.Sort()
        Return list

    End Function

    ''' <summary>
    ''' Selects the row at baseIndex plus each relative index, skipping any outside the list, then
    ''' focuses and scrolls to the first row selected. With baseIndex 10, indexes 0 and 2 select
    ''' rows 10 and 12.
    ''' </summary>
    Private Sub RestoreSelectedIndexesToListView(ByVal lvw As ListView, ByVal indexes As List(Of Integer), ByVal baseIndex As Integer)

        If lvw Is Nothing Then Return
        If indexes Is Nothing Then Return
        If indexes.Count = 0 Then Return

        Dim firstItem As ListViewItem = Nothing
        ' Reached only when there is something to restore, so an empty index list keeps whatever
        ' selection the ListView already had.
        lvw.SelectedIndices.Clear()

        For Each relativeIndex As Integer In indexes
            Dim actualIndex As Integer = baseIndex + relativeIndex

            If actualIndex < 0 OrElse actualIndex >= lvw.Items.Count Then Continue For

            lvw.Items(actualIndex).Selected = True
            ' When the indexes are sorted, as both loaders produce them, the first selected row is
            ' the topmost one, which EnsureVisible brings into view.
            If firstItem Is Nothing Then
                firstItem = lvw.Items(actualIndex)
            End If
        Next

        If firstItem IsNot Nothing Then
            firstItem.Focused = True
            firstItem.EnsureVisible()
        End If

    End Sub

    ''' <summary>Read values from JObject by column number (Parent GPX common)</summary>
    Private Function ReadStrByCol(o As JObject, idx As Integer) As String
        ' Looks up by column key only; the empty property name turns off ReadRowValue's second
        ' lookup.
        Return ReadRowValue(o, idx, "")
    End Function


    ' ============================================================
    '  Data classes
    ' ============================================================
    Public Class MapEditDto
        ''' <summary>
        ''' In-memory row shared by the save and both load paths; Time holds UTC, with MinValue
        ''' meaning no time.
        ''' </summary>
        Public Property No As Integer
        Public Property Time As DateTime
        Public Property Latitude As Double
        Public Property Longitude As Double
        Public Property Elevation As Double
        Public Property Speed As Double
        Public Property Distance As Double
        Public Property Gap As Double
        Public Property Slope As Double
        Public Property Heading As String
        Public Property Label As String
        Public Property Description As String
    End Class

    ''' <summary>
    ''' JSON shape of one point: Time as a string, and numbers as Decimal so the rounding from ToSer
    ''' survives serialization. Latitude and Longitude are nullable so FromSer can tell a missing
    ''' coordinate from zero; the other numbers become 0 when absent.
    ''' </summary>
    Public Class MapEditDtoSer
        Public Property No As Integer
        Public Property Time As String
        Public Property Latitude As Decimal?
        Public Property Longitude As Decimal?
        Public Property Elevation As Decimal
        Public Property Speed As Decimal
        Public Property Distance As Decimal
        Public Property Gap As Decimal
        Public Property Slope As Decimal
        Public Property Heading As String
        Public Property Label As String
        Public Property Description As String
    End Class

    ''' <summary>
    ''' Top-level JSON shape; its property names are the JSON keys and match the KEY_* constants. In
    ''' a loaded file, each list is Nothing when its key is absent.
    ''' </summary>
    Public Class MapEditFileSer
        Public Property FileType As String
        Public Property Version As Integer
        Public Property Mode As String
        Public Property StartPoint As List(Of MapEditJsonIO.MapEditDtoSer)
        Public Property Items As List(Of MapEditJsonIO.MapEditDtoSer)
        Public Property EndPoint As List(Of MapEditJsonIO.MapEditDtoSer)
        Public Property SelectedIndexes As List(Of Integer)
    End Class

    ''' <summary>
    ''' Loaded form of a file. The constructor gives every header field and list a default, so a
    ''' MapEditFile built by ConvertJObjectToMapEditDto never holds Nothing collections.
    ''' </summary>
    Public Class MapEditFile
        Public Sub New()
            FileType = FILETYPE_MAPEDIT
            Version = MAPEDIT_JSON_VERSION
            Mode = ""
            StartPoint = New List(Of MapEditJsonIO.MapEditDto)()
            Items = New List(Of MapEditJsonIO.MapEditDto)()
            EndPoint = New List(Of MapEditJsonIO.MapEditDto)()
            SelectedIndexes = New List(Of Integer)()
        End Sub

        Public Property FileType As String
        Public Property Version As Integer
        Public Property Mode As String
        Public Property StartPoint As List(Of MapEditJsonIO.MapEditDto)
        Public Property Items As List(Of MapEditJsonIO.MapEditDto)
        Public Property EndPoint As List(Of MapEditJsonIO.MapEditDto)
        Public Property SelectedIndexes As List(Of Integer)
    End Class
End Module
