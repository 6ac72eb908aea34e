' Loads photo metadata (position, altitude, image direction, GPS and shooting timestamps, XMP
' title and description) from a folder and keeps it in the shared PhotoList. It reads the files
' either with the MetadataExtractor library or with one ExifTool run over a list file.
' BuildPhotoLink passes that list and the GPX ListView to PhotoGpxLinkerModule and stores the
' results in PointToPhotoMap, LinkHitTypeByUid and LinkInfoByUid, all keyed by the ListView item
' Name (uid). PointToPhotoMap values are positions in PhotoList, so lookups only make sense
' against the list that was current when linking ran. UpdatePhotoIcon and UpdatePhotoTextByUid
' read those maps and remember the uids they touched, so the next call can undo marks and texts
' for points that lost their link. CreateGpxFromPhotos writes GPS-tagged photos straight to a GPX
' file, and ClearAllPhotoLinks and PhotoLinkClear reset all link state.
Option Strict On
Option Explicit On

Imports System.Diagnostics
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Threading
Imports MetadataExtractor
Imports MetadataExtractor.Formats.Exif
Imports MetadataExtractor.Formats.Xmp
Imports System.Windows.Forms

Public Module PhotoGpxModule

    ''' <summary>
    ''' Values for the targetField argument of UpdatePhotoTextByUid: NONE makes it return at once,
    ''' LABEL writes the photo file name into the Label field and DESC writes it into the Desc
    ''' field.
    ''' </summary>
    Public Const GPX_TEXT_NONE As Integer = 0
    Public Const GPX_TEXT_LABEL As Integer = 1
    Public Const GPX_TEXT_DESC As Integer = 2

    Public Const PHOTO_PROC_INNER As Boolean = False
    Public Const PHOTO_PROC_OUTER As Boolean = True

    ''' <summary>
    ''' With -n the values are numeric, and with -s -s -s they are bare values without tag names. -T
    ''' prints one tab-separated row per file with the tags in the order listed, and
    ''' ParseExifToolTabLine reads them by column position. The trailing -@ takes the next argument
    ''' as a file of arguments; BuildExifToolArgs appends the quoted path of the temporary list of
    ''' photo paths.
    ''' </summary>
    Private Const EXIFTOOL_ARGS_BASE As String =
    "-n -s -s -s -T " &
    "-GPSLatitude -GPSLongitude -GPSAltitude -GPSImgDirection " &
    "-GPSDateTime -DateTimeOriginal " &
    "-XMP-dc:Title -XMP-dc:Description " &
    "-charset filename=utf8 " &
    "-@ "

    ''' <summary>
    ''' Metadata of one photo. Each Has flag tells whether the matching value was found; when it is
    ''' False the value keeps its default. TimeUtc and SortTimeUtc come only from the GPS timestamp:
    ''' both loaders copy GpsTimeUtc into them and set HasTime when HasGpsTime is True. Otherwise
    ''' SortTimeUtc is Date.MinValue. ShootTimeLocal is the camera clock reading with no zone
    ''' conversion.
    ''' </summary>
    Public Class T_PHOTO_META
        Public FilePath As String

        Public Latitude As Double
        Public Longitude As Double
        Public Elevation As Double
        Public HasGps As Boolean

        Public HeadingDeg As Double
        Public HasHeading As Boolean

        Public TimeUtc As Date
        Public HasTime As Boolean

        Public SortTimeUtc As Date

        Public HasGpsTime As Boolean
        Public GpsTimeUtc As Date
        Public HasShootTime As Boolean
        Public ShootTimeLocal As Date

        Public Label As String
        Public Description As String
    End Class

    Public Delegate Sub ProgressCallback(percent As Integer, message As String)

    ''' <summary>
    ''' Photos from the last load. Every call of LoadPhotoMetaList or LoadPhotoMetaListByExifTool
    ''' replaces it, including the early returns, which leave it empty.
    ''' </summary>
    Public PhotoList As New List(Of T_PHOTO_META)
    ''' <summary>
    ''' Maps a GPX point uid (ListView item Name) to an index into PhotoList; BuildPhotoLink
    ''' replaces the whole object.
    ''' </summary>
    Public PointToPhotoMap As New Dictionary(Of String, Integer)
    ''' <summary>
    ''' Maps a uid to the link type id from the linker; 0 or a missing key means no link.
    ''' BuildPhotoLink clears and refills this dictionary in place, so the object reference stays
    ''' the same.
    ''' </summary>
    Public LinkHitTypeByUid As New Dictionary(Of String, Integer)
    ''' <summary>
    ''' Maps a uid to the linker's detailed result; BuildPhotoLink clears and refills it in place,
    ''' the same way as LinkHitTypeByUid.
    ''' </summary>
    Public LinkInfoByUid As New Dictionary(Of String, PhotoGpxLinkerModule.T_PHOTO_LINK_RESULT)
    ''' <summary>
    ''' Uids changed on the last run of UpdatePhotoTextByUid or UpdatePhotoIcon, compared
    ''' case-insensitively. On the next run, any uid here that is no longer linked gets its text or
    ''' mark cleared.
    ''' </summary>
    Private LastPhotoTextUids As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private LastPhotoIconUids As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Resolves a uid to its photo in order: map lookup, range check against the current PhotoList,
    ''' non-empty path, and then a file existence check when requireFileExists is True. Each failure
    ''' after a successful lookup resets the outputs to -1, "" and Nothing before returning False.
    ''' </summary>
    Public Function TryResolvePhotoByUid(uid As String, ByRef photoIndex As Integer,
                                         ByRef photoPath As String, ByRef meta As T_PHOTO_META,
                                         Optional requireFileExists As Boolean = True) As Boolean

        photoIndex = -1
        photoPath = ""
        meta = Nothing

        If String.IsNullOrEmpty(uid) Then Return False
        If Not PointToPhotoMap.TryGetValue(uid, photoIndex) Then Return False
        ' This check catches a map value that does not fit the current list, for example index 5
        ' when PhotoList holds only 3 entries.
        If photoIndex < 0 OrElse photoIndex >= PhotoList.Count Then
            photoIndex = -1
            Return False
        End If

        meta = PhotoList(photoIndex)
        If meta Is Nothing Then
            photoIndex = -1
            Return False
        End If

        photoPath = meta.FilePath
        If String.IsNullOrEmpty(photoPath) Then
            photoIndex = -1
            meta = Nothing
            photoPath = ""
            Return False
        End If

        ' This is the only disk access. The name, path and debug helpers pass
        ' requireFileExists:=False, so a moved or deleted file still resolves to its stored path.
        If requireFileExists AndAlso Not System.IO.File.Exists(photoPath) Then
            photoIndex = -1
            meta = Nothing
            photoPath = ""
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Returns only the file name part of the stored path, for example IMG_0012.JPG, and "" when
    ''' the uid is not linked. UpdatePhotoTextByUid uses this for the Label and Desc text.
    ''' </summary>
    Public Function GetPhotoFileNameByUid(uid As String) As String
        Dim photoIndex As Integer
        Dim photoPath As String = ""
        Dim meta As T_PHOTO_META = Nothing

        If Not TryResolvePhotoByUid(uid, photoIndex, photoPath, meta, requireFileExists:=False) Then
            Return ""
        End If

        Return System.IO.Path.GetFileName(photoPath)
    End Function

    ''' <summary>
    ''' Reads the link type id stored by BuildPhotoLink; 0 is returned for an empty uid or a uid
    ''' with no entry.
    ''' </summary>
    Public Function GetPhotoMatchIdByUid(uid As String) As Integer
        If String.IsNullOrEmpty(uid) Then
            Return 0
        End If

        If LinkHitTypeByUid Is Nothing Then
            Return 0
        Else

            Dim matchId As Integer = 0
            If LinkHitTypeByUid.TryGetValue(uid, matchId) Then
                Return matchId
            Else
                Return 0
            End If
        End If

    End Function

    ''' <summary>
    ''' Maps a link type id to its mark string. Valid ids run from 1 to Length-1, so index 0 is
    ''' never returned. With four marks, id 3 gives linkMarks(3), while 0, 4 or a negative id give
    ''' "".
    ''' </summary>
    Private Function GetLinkMarkById(id As Integer, linkMarks() As String) As String

        If linkMarks Is Nothing Then Return ""
        If id < 1 OrElse id >= linkMarks.Length Then Return ""
        Return linkMarks(id)

    End Function

    ''' <summary>
    ''' An unlinked uid has id 0, so it yields "".
    ''' </summary>
    Public Function GetPhotoIconByUid(uid As String, linkMarks() As String) As String
        Return GetLinkMarkById(GetPhotoMatchIdByUid(uid), linkMarks)
    End Function

    ''' <summary>
    ''' Chooses the reader. When exifToolFullPath names an existing file, the whole batch goes to
    ''' LoadPhotoMetaListByExifTool together with the file list already collected. When it is empty
    ''' or missing, each file is read with ReadPhotoMeta. Every path replaces PhotoList with the
    ''' result.
    ''' </summary>
    Public Function LoadPhotoMetaList(folder As String, tz As TimeZoneInfo, PROG_OUT As String,
                              Optional cb As Action(Of Integer, String) = Nothing, Optional exifToolFullPath As String = "",
                              Optional includeSubfolders As Boolean = False) As List(Of T_PHOTO_META)

        Dim list As New List(Of T_PHOTO_META)

        ' A missing folder, or a folder with no matching files, still replaces PhotoList with an
        ' empty list.
        If String.IsNullOrEmpty(folder) OrElse Not System.IO.Directory.Exists(folder) Then
            PhotoList = list
            Return list
        End If

        Dim targets As List(Of String) = CollectTargetPhotoFiles(folder, includeSubfolders)
        If targets.Count <= 0 Then
            PhotoList = list
            Return list
        End If

        ' A path to a file that does not exist falls through to the built-in reader instead of
        ' failing.
        If Not String.IsNullOrEmpty(exifToolFullPath) Then
            If System.IO.File.Exists(exifToolFullPath) Then
                CM.DebOut($"[PHT][LOD][EXF] {exifToolFullPath}", CM.LVL_DEBUG)
                Return LoadPhotoMetaListByExifTool(folder, tz, PROG_OUT, exifToolFullPath, cb, includeSubfolders, targets)
            Else
                CM.DebOut($"[PHT][LOD][EXF][NG] not found {exifToolFullPath}", CM.LVL_DEBUG)
            End If
        End If

        Dim totalFiles As Integer = targets.Count
        Dim processed As Integer = 0

        For Each f As String In targets
            processed += 1

            ' This path reports progress only up to 70 percent; for example, the 3rd of 10 files
            ' reports CInt(3*70/10) = 21.
            If cb IsNot Nothing AndAlso totalFiles > 0 Then
                Dim percent As Integer = CInt(processed * 70 / totalFiles)
                cb(percent, $"{"Loading Photo Metadata"}")
            End If

            Dim m As T_PHOTO_META = ReadPhotoMeta(f, tz)

            ' A photo is kept when it has a position, a GPS time or a shooting time; one with only
            ' a title or heading is dropped. ReadPhotoMeta returns Nothing when the file cannot be
            ' read at all.
            If m IsNot Nothing AndAlso (m.HasGps OrElse m.HasGpsTime OrElse m.HasShootTime) Then
                list.Add(m)
            Else
                CM.DebOut($"[PHT][SKP][NOMETA:{f}]", CM.LVL_DEBUG)
            End If
        Next

        PhotoList = list
        Return list
    End Function

    ''' <summary>
    ''' Reads one file with MetadataExtractor, using only the first GpsDirectory. Each tag group is
    ''' read in its own Try, so a malformed field loses only that field. An exception from
    ''' ReadMetadata itself reaches the outer Catch and yields Nothing.
    ''' </summary>
    Private Function ReadPhotoMeta(filePath As String,
                                tz As TimeZoneInfo) As T_PHOTO_META

        Try
            Dim directories As IReadOnlyList(Of MetadataExtractor.Directory) =
                ImageMetadataReader.ReadMetadata(filePath)

            Dim m As New T_PHOTO_META
            m.FilePath = filePath

            Dim gpsDir As GpsDirectory =
                    directories.OfType(Of GpsDirectory)().FirstOrDefault()

            ' DMS -> DEG
            Try
                Dim latDms As Rational() = Nothing
                Dim latRef As String = Nothing
                If gpsDir IsNot Nothing Then
                    latDms = gpsDir.GetRationalArray(GpsDirectory.TagLatitude)
                    latRef = gpsDir.GetString(GpsDirectory.TagLatitudeRef)
                End If
                ' At least three rationals are needed (degrees, minutes, seconds). Only a
                ' reference of exactly "S" makes the value negative, so a missing reference keeps
                ' it positive. Latitude alone is enough to set HasGps.
                If latDms IsNot Nothing AndAlso latDms.Length >= 3 Then
                    Dim lat As Double = ConvertDmsToDegrees(latDms)
                    If latRef = "S" Then lat = -lat
                    m.Latitude = lat
                    m.HasGps = True
                End If
            Catch
            End Try

            ' DMS -> DEG
            Try
                Dim lonDms As Rational() = Nothing
                Dim lonRef As String = Nothing
                If gpsDir IsNot Nothing Then
                    lonDms = gpsDir.GetRationalArray(GpsDirectory.TagLongitude)
                    lonRef = gpsDir.GetString(GpsDirectory.TagLongitudeRef)
                End If
                ' Longitude follows the same rule, with "W" making the value negative; it can also
                ' set HasGps on its own.
                If lonDms IsNot Nothing AndAlso lonDms.Length >= 3 Then
                    Dim lon As Double = ConvertDmsToDegrees(lonDms)
                    If lonRef = "W" Then lon = -lon
                    m.Longitude = lon
                    m.HasGps = True
                End If
            Catch
            End Try

            Try
                Dim altR As Rational = Nothing
                ' Elevation has no flag of its own and stays 0 when the tag is missing; HasGps
                ' does not depend on it.
                If gpsDir IsNot Nothing AndAlso
                        gpsDir.TryGetRational(GpsDirectory.TagAltitude, altR) Then
                    m.Elevation = altR.ToDouble()
                    ' Altitude reference 1 means below sea level.
                    Dim altRef As Integer
                    If gpsDir.TryGetInt32(GpsDirectory.TagAltitudeRef, altRef) AndAlso altRef = 1 Then m.Elevation = -m.Elevation
                End If
            Catch
            End Try

            Try
                Dim dirR As Rational = Nothing
                If gpsDir IsNot Nothing AndAlso
                        gpsDir.TryGetRational(GpsDirectory.TagImgDirection, dirR) Then
                    m.HeadingDeg = dirR.ToDouble()
                    m.HasHeading = True
                End If
            Catch
            End Try

            ' @GPS Time
            m.HasGpsTime = False

            Try
                Dim gpsDateStr As String = Nothing
                Dim gpsTimeArr As Rational() = Nothing
                If gpsDir IsNot Nothing Then
                    gpsDateStr = gpsDir.GetString(GpsDirectory.TagDateStamp)
                    gpsTimeArr = gpsDir.GetRationalArray(GpsDirectory.TagTimeStamp)
                End If
                ' The date stamp is text split on colons into year, month and day, and the time
                ' stamp is three rationals for hour, minute and second. Each time part is rounded
                ' with CInt, so 12, 30 and 15.4 give 12:30:15. A value the DateTime constructor
                ' rejects, such as a second that rounds to 60, throws, and the Catch leaves
                ' HasGpsTime False.
                If Not String.IsNullOrEmpty(gpsDateStr) AndAlso
                        gpsTimeArr IsNot Nothing AndAlso gpsTimeArr.Length >= 3 Then

                    Dim parts() As String = gpsDateStr.Split(":"c)
                    If parts.Length = 3 Then
                        Dim year As Integer = Integer.Parse(parts(0), CultureInfo.InvariantCulture)
                        Dim month As Integer = Integer.Parse(parts(1), CultureInfo.InvariantCulture)
                        Dim day As Integer = Integer.Parse(parts(2), CultureInfo.InvariantCulture)

                        Dim hour As Integer = CInt(gpsTimeArr(0).ToDouble())
                        Dim minute As Integer = CInt(gpsTimeArr(1).ToDouble())
                        Dim second As Integer = CInt(gpsTimeArr(2).ToDouble())

                        ' Kind is Utc because EXIF GPS date and time stamps are recorded in UTC.
                        m.GpsTimeUtc = New DateTime(year, month, day, hour, minute, second, DateTimeKind.Utc)
                        m.HasGpsTime = True
                    End If
                End If
            Catch
            End Try

            ' @Photo dateTimeOriginal
            m.HasShootTime = False
            ' All directories are searched, and the first one holding a parsable DateTimeOriginal
            ' wins. The value is kept as read, with no time zone applied.
            For Each d In directories
                Dim dt As DateTime
                If d.TryGetDateTime(ExifDirectoryBase.TagDateTimeOriginal, dt) Then
                    m.ShootTimeLocal = dt
                    m.HasShootTime = True
                    Exit For
                End If
            Next
            If Not m.HasShootTime Then
                CM.DebOut($"[PHT][SHT][NG] {filePath} DateTimeOriginal not found", CM.LVL_DEBUG)
            End If

            ' Sorting and GPX output use only GPS time. A photo with only a shooting time gets
            ' HasTime False and SortTimeUtc Date.MinValue.
            If m.HasGpsTime Then
                m.TimeUtc = m.GpsTimeUtc
                m.SortTimeUtc = m.GpsTimeUtc
                m.HasTime = True
            Else
                m.HasTime = False
                m.SortTimeUtc = Date.MinValue
            End If


            ' Takes the first item of the Dublin Core title and description arrays from XMP; when
            ' they are absent, Label and Description stay Nothing.
            Try
                Dim xmpDir As XmpDirectory =
                    directories.OfType(Of XmpDirectory)().FirstOrDefault()

                If xmpDir IsNot Nothing AndAlso xmpDir.XmpMeta IsNot Nothing Then
                    m.Label = xmpDir.XmpMeta.GetPropertyString(
                        "http://purl.org/dc/elements/1.1/", "title[1]")
                    m.Description = xmpDir.XmpMeta.GetPropertyString(
                        "http://purl.org/dc/elements/1.1/", "description[1]")
                End If
            Catch
            End Try

            Return m

        Catch ex As Exception
            CM.DebOut($"[PHT][META][ERR] {filePath} {ex.Message}", CM.LVL_DEBUG)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Computes degrees + minutes/60 + seconds/3600. For example, 35, 30 and 36 give 35 + 0.5 +
    ''' 0.01 = 35.51. The caller applies the sign.
    ''' </summary>
    Private Function ConvertDmsToDegrees(dms As Rational()) As Double
        If dms Is Nothing OrElse dms.Length < 3 Then Return 0.0

        Dim deg As Double = dms(0).ToDouble()
        Dim min As Double = dms(1).ToDouble()
        Dim sec As Double = dms(2).ToDouble()

        Return deg + (min / 60.0) + (sec / 3600.0)
    End Function

    ''' <summary>
    ''' Gives the temporary ListView in CreateGpxFromPhotos twelve columns, No through Desc, indexed
    ''' 0 to 11 as noted. The Clear first keeps repeated calls from appending duplicate columns.
    ''' </summary>
    Private Sub InitTempListViewColumns(lvw As ListView)

        lvw.Columns.Clear()
        lvw.Columns.Add("No")       ' 0
        lvw.Columns.Add("Time")     ' 1
        lvw.Columns.Add("Lat")      ' 2
        lvw.Columns.Add("Lon")      ' 3
        lvw.Columns.Add("Ele")      ' 4
        lvw.Columns.Add("Speed")    ' 5
        lvw.Columns.Add("Dist")     ' 6
        lvw.Columns.Add("Gap")      ' 7
        lvw.Columns.Add("Slope")    ' 8
        lvw.Columns.Add("Head")     ' 9
        lvw.Columns.Add("Label")    ' 10
        lvw.Columns.Add("Desc")     ' 11

    End Sub

    ''' <summary>
    ''' Writes a GPX file straight from a photo folder. Photos without a position are dropped, and
    ''' the rest are ordered by SortTimeUtc and turned into rows of a hidden ListView, which
    ''' SaveGpxFromListView then saves. Returns the number of GPS-tagged photos written, or 0 after
    ''' showing a message when there is nothing to write.
    ''' </summary>
    Public Function CreateGpxFromPhotos(photoFolder As String,
                                    userGpxPath As String,
                                    tz As TimeZoneInfo,
                                    mainForm As frmMain) As Integer

        ' PhotoList stays the linked folder's list, which PointToPhotoMap indexes.
        Dim linkedList As List(Of T_PHOTO_META) = PhotoList
        ' No ExifTool path is passed, so this always uses the built-in reader. LoadPhotoMetaList
        ' overwrites PhotoList, which is why the linked list is put back on the next line.
        Dim list As List(Of T_PHOTO_META) = LoadPhotoMetaList(photoFolder, tz, "MAIN")
        PhotoList = linkedList
        If list Is Nothing OrElse list.Count = 0 Then
            MessageBox.Show(
            "No photos found in the selected folder.",
            "Create GPX",
            MessageBoxButtons.OK,
            MessageBoxIcon.Exclamation)
            Return 0
        End If

        ' OrderBy is stable, so photos without GPS time (all at Date.MinValue) come first in
        ' folder enumeration order, followed by the rest in GPS time order.
        Dim sorted As List(Of T_PHOTO_META) =
        list.Where(Function(x) x.HasGps).
        OrderBy(Function(x) x.SortTimeUtc).
        ToList()

        If sorted.Count = 0 Then
            MessageBox.Show(
            "No usable photos (GPS required).",
            "Create GPX",
            MessageBoxButtons.OK,
            MessageBoxIcon.Exclamation)
            Return 0
        End If

        Dim tempLvw As New ListView()
        InitTempListViewColumns(tempLvw)

        Dim index As Long = 1

        For Each m As T_PHOTO_META In sorted

            ' TimeUtc is copied even when HasTime is False; it then holds the default Date value.
            Dim pt = New frmMain.T_GPX_LISTITEM With {
            .Latitude = m.Latitude,
            .Longitude = m.Longitude,
            .Elevation = m.Elevation,
            .TimeUtc = m.TimeUtc
        }

            If m.HasHeading Then
                ' The heading is written as a whole number, for example 123.6 becomes "124";
                ' without a heading the text is empty.
                pt.Heading = m.HeadingDeg.ToString("F0", CultureInfo.InvariantCulture)
            Else
                pt.Heading = ""
            End If

            pt.Label = If(m.Label, "")
            pt.Description = If(m.Description, "")

            ' index numbers the rows from 1 in sorted order.
            Dim item As ListViewItem =
                GpxListViewRegister.CreateItem(pt, index, tz, False, False)

            tempLvw.Items.Add(item)
            index += 1
        Next

        GpxFileIO.SaveGpxFromListView(tempLvw, userGpxPath,
                                      0, mainForm, 1, tempLvw.Items.Count, False)

        Return sorted.Count
    End Function

    ''' <summary>
    ''' Reads the enabled link criteria from param.link_unit: slots 1, 2 and 3 feed delayWatch,
    ''' distanceWatch and bearingWatch. It then runs PhotoGpxLinkerModule.BuildPhotoLinkCore against
    ''' the current PhotoList and publishes the three result maps. An empty list, empty marks or
    ''' empty units return early and leave the existing links untouched.
    ''' </summary>
    Public Sub BuildPhotoLink(lvw As ListView, tz As TimeZoneInfo, param As Globals.T_PREVIEWPARAMS)

        If lvw Is Nothing OrElse lvw.Items.Count = 0 Then Exit Sub
        If param.LINK_MARKS Is Nothing OrElse param.LINK_MARKS.Length = 0 Then Exit Sub
        If param.link_unit Is Nothing OrElse param.link_unit.Length = 0 Then Exit Sub

        Dim delayWatch As Integer = 0
        Dim distanceWatch As Integer = 0
        Dim bearingWatch As Double = 0

        ' A value is taken only when its flag is set; otherwise the watch stays 0. For example,
        ' link_unit(2) with flg True and prm 50 gives distanceWatch 50.
        If param.link_unit.Length > 1 AndAlso param.link_unit(1).flg Then
            delayWatch = param.link_unit(1).prm
        End If
        If param.link_unit.Length > 2 AndAlso param.link_unit(2).flg Then
            distanceWatch = param.link_unit(2).prm
        End If
        If param.link_unit.Length > 3 AndAlso param.link_unit(3).flg Then
            bearingWatch = param.link_unit(3).prm
        End If

        ' Trigger ids are added in the fixed order 1, 2, 3: one for each criterion whose flag is
        ' set and whose value is not negative. With only distance enabled the list is {2}.
        Dim triggerList As New List(Of Integer)

        If delayWatch >= 0 AndAlso
           param.link_unit(1).flg Then
            triggerList.Add(1)
        End If

        If distanceWatch >= 0 AndAlso
           param.link_unit(2).flg Then
            triggerList.Add(2)
        End If

        If bearingWatch >= 0 AndAlso
           param.link_unit(3).flg Then
            triggerList.Add(3)
        End If

        ' Results go into fresh dictionaries first, so the published maps change only after the
        ' linker has returned.
        Dim pointToPhoto As New Dictionary(Of String, Integer)
        Dim hitTypeMap As New Dictionary(Of String, Integer)
        Dim linkInfoMap As New Dictionary(Of String, PhotoGpxLinkerModule.T_PHOTO_LINK_RESULT)

        PhotoGpxLinkerModule.BuildPhotoLinkCore(
            lvw,
            PhotoList,
            tz,
            delayWatch,
            distanceWatch,
            bearingWatch,
            triggerList,
            pointToPhoto,
            hitTypeMap,
            linkInfoMap,
            param.LINK_MARKS
        )

        ' PointToPhotoMap is swapped for the new object, while the other two maps are cleared and
        ' refilled in place, so any code holding them sees the new content.
        PointToPhotoMap = pointToPhoto
        LinkHitTypeByUid.Clear()

        For Each kv As KeyValuePair(Of String, Integer) In hitTypeMap
            LinkHitTypeByUid(kv.Key) = kv.Value
        Next

        LinkInfoByUid.Clear()
        For Each kv As KeyValuePair(Of String, PhotoGpxLinkerModule.T_PHOTO_LINK_RESULT) In linkInfoMap
            LinkInfoByUid(kv.Key) = kv.Value
        Next

    End Sub

    ''' <summary>
    ''' Returns the stored path even when the file no longer exists, and "" when the uid is not
    ''' linked.
    ''' </summary>
    Public Function GetPhotoPathByUid(uid As String) As String
        Dim photoIndex As Integer
        Dim photoPath As String = ""
        Dim meta As T_PHOTO_META = Nothing

        If Not TryResolvePhotoByUid(uid, photoIndex, photoPath, meta, requireFileExists:=False) Then
            Return ""
        End If

        Return photoPath
    End Function

    ''' <summary>
    ''' Applies link marks to the ListView as a diff in two passes. The first pass clears MatchId
    ''' and the PHOTO check mark for uids marked last time but not linked now. The second pass sets
    ''' MatchId and the mark for every uid linked now. Items are found by key, so each
    ''' ListViewItem.Name must equal its uid.
    ''' </summary>
    Public Sub UpdatePhotoIcon(lvw As ListView, linkMarks() As String)

        If lvw Is Nothing OrElse linkMarks Is Nothing Then Exit Sub

        ' Only uids with a positive type id count as linked. An entry with id 0 or less is treated
        ' as unlinked, so the first pass may remove its mark.
        Dim currentLinkedUids As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If LinkHitTypeByUid IsNot Nothing Then
            For Each kv As KeyValuePair(Of String, Integer) In LinkHitTypeByUid
                Dim uid As String = kv.Key
                Dim typeId As Integer = kv.Value
                If uid = "" OrElse typeId <= 0 Then Continue For

                currentLinkedUids.Add(uid)
            Next
        End If

        ProgressHub.PROGRESS_BEGIN("Updating GPX List (Photo)", False, "MAP", False)

        lvw.BeginUpdate()
        lvw.SuspendLayout()
        Try

            Dim total As Integer = LastPhotoIconUids.Count + currentLinkedUids.Count
            Dim current As Integer = 0

            For Each uid As String In LastPhotoIconUids
                If Not currentLinkedUids.Contains(uid) Then
                    If uid = "" Then Continue For
                    If Not lvw.Items.ContainsKey(uid) Then Continue For

                    Dim item As ListViewItem = lvw.Items(uid)
                    If item Is Nothing Then Continue For

                    ' T_GPX_LISTITEM is a class (TryCast needs a reference type), so changing
                    ' MatchId changes the object the Tag already holds; the assignment puts back
                    ' the same reference.
                    Dim pt As frmMain.T_GPX_LISTITEM = TryCast(item.Tag, frmMain.T_GPX_LISTITEM)
                    If pt IsNot Nothing Then
                        pt.MatchId = 0
                        item.Tag = pt
                    End If

                    ChkMarkManagerModule.RemoveChkMark(uid, "PHOTO")

                    If item.SubItems.Count > 0 Then
                        ' The check column text is rebuilt from ChkMarkManagerModule once the
                        ' PHOTO mark has changed.
                        item.SubItems(Globals.LVW_CHK).Text = ChkMarkManagerModule.BuildChkText(uid)
                    End If

                    current += 1
                    ProgressHub.PROGRESS_UPDATEEX(current, total, "Updating GPX List (Photo)",
                                          5, False, "MAP", False, 100)

                End If
            Next

            For Each uid As String In currentLinkedUids
                If uid = "" Then Continue For
                If Not lvw.Items.ContainsKey(uid) Then Continue For

                Dim item As ListViewItem = lvw.Items(uid)
                If item Is Nothing Then Continue For

                Dim linkId As Integer = 0
                If LinkHitTypeByUid IsNot Nothing Then
                    LinkHitTypeByUid.TryGetValue(uid, linkId)
                End If

                Dim pt As frmMain.T_GPX_LISTITEM = TryCast(item.Tag, frmMain.T_GPX_LISTITEM)
                If pt IsNot Nothing Then
                    pt.MatchId = linkId
                    item.Tag = pt
                End If

                ' The mark string is picked by link type through GetLinkMarkById, so type 2 uses
                ' linkMarks(2) and an id out of range gives "".
                ChkMarkManagerModule.SetChkMark(uid, "PHOTO", ChkMarkManagerModule.CHKMARK_PRIORITY_PHOTO, GetLinkMarkById(linkId, linkMarks))

                If item.SubItems.Count > 0 Then
                    item.SubItems(Globals.LVW_CHK).Text = ChkMarkManagerModule.BuildChkText(uid)
                End If

                current += 1
                ProgressHub.PROGRESS_UPDATEEX(current, total, "Updating GPX List (Photo)",
                                              5, False, "MAP", False, 100)

            Next

            LastPhotoIconUids = currentLinkedUids

        Finally
            lvw.ResumeLayout()
            lvw.EndUpdate()
            ProgressHub.PROGRESS_END("Updating GPX List (Photo)", False, "MAP", False)
        End Try

    End Sub

    ''' <summary>
    ''' True when the uid maps to a photo with a non-empty path; the file does not have to exist.
    ''' </summary>
    Public Function HasPhotoByUid(uid As String) As Boolean
        If String.IsNullOrEmpty(uid) Then Return False

        Dim path As String = GetPhotoPathByUid(uid)

        If String.IsNullOrEmpty(path) Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Removes one uid from the three link maps, its PHOTO mark and the icon trace. It does not
    ''' touch the ListView or LastPhotoTextUids, so the caller must refresh the item's MatchId and
    ''' check column text.
    ''' </summary>
    Public Sub UnlinkPhotoByUid(uid As String)

        If String.IsNullOrEmpty(uid) Then Exit Sub

        If PointToPhotoMap.ContainsKey(uid) Then
            PointToPhotoMap.Remove(uid)
        End If

        If LinkHitTypeByUid IsNot Nothing AndAlso LinkHitTypeByUid.ContainsKey(uid) Then
            LinkHitTypeByUid.Remove(uid)
        End If

        If LinkInfoByUid IsNot Nothing AndAlso LinkInfoByUid.ContainsKey(uid) Then
            LinkInfoByUid.Remove(uid)
        End If

        ChkMarkManagerModule.RemoveChkMark(uid, "PHOTO")

        If LastPhotoIconUids.Contains(uid) Then
            LastPhotoIconUids.Remove(uid)
        End If

    End Sub

    ''' <summary>
    ''' Clears every link map and the photo preview, then walks all ListView items, linked or not.
    ''' For each it resets MatchId, the PHOTO mark, the check column text and any item image. When
    ''' nothing is linked at all, only the preview is cleared.
    ''' </summary>
    Public Sub ClearAllPhotoLinks(lvw As ListView, mapform As frmMap)

        Dim hasPoint As Boolean = (PointToPhotoMap.Count > 0)
        Dim hasHitType As Boolean = (LinkHitTypeByUid IsNot Nothing AndAlso LinkHitTypeByUid.Count > 0)
        Dim hasLinkInfo As Boolean = (LinkInfoByUid IsNot Nothing AndAlso LinkInfoByUid.Count > 0)
        Dim hasIconTrace As Boolean = (LastPhotoIconUids.Count > 0)

        If Not hasPoint AndAlso Not hasHitType AndAlso Not hasLinkInfo AndAlso Not hasIconTrace Then
            PhotoPreviewController.ClearPhotoPreview(mapform)
            Exit Sub
        End If

        PointToPhotoMap.Clear()
        If LinkHitTypeByUid IsNot Nothing Then LinkHitTypeByUid.Clear()
        If LinkInfoByUid IsNot Nothing Then LinkInfoByUid.Clear()

        PhotoPreviewController.ClearPhotoPreview(mapform)

        ' Without a ListView the icon trace is still emptied, so the next UpdatePhotoIcon starts
        ' from an empty set.
        If lvw Is Nothing Then
            LastPhotoIconUids.Clear()
            Exit Sub
        End If

        lvw.BeginUpdate()
        Try
            For Each item As ListViewItem In lvw.Items
                If item Is Nothing Then Continue For

                Dim uid As String = item.Name

                Dim pt As frmMain.T_GPX_LISTITEM = TryCast(item.Tag, frmMain.T_GPX_LISTITEM)
                If pt IsNot Nothing AndAlso pt.MatchId <> 0 Then
                    pt.MatchId = 0
                    item.Tag = pt
                End If

                If uid <> "" Then
                    ChkMarkManagerModule.RemoveChkMark(uid, "PHOTO")
                End If

                If item.SubItems.Count > 0 Then
                    item.SubItems(Globals.LVW_CHK).Text = ChkMarkManagerModule.BuildChkText(uid)
                End If

                ' Each image property is written only when it differs from the reset value, which
                ' avoids needless item updates inside BeginUpdate.
                If item.ImageIndex <> -1 Then item.ImageIndex = -1
                If item.ImageKey <> "" Then item.ImageKey = ""
                If item.StateImageIndex <> 0 Then item.StateImageIndex = 0
            Next
        Finally
            lvw.EndUpdate()
        End Try

        LastPhotoIconUids.Clear()
    End Sub

    ''' <summary>
    ''' Resolves the uid without a file check and passes each metadata field to CM.DebOut, one line
    ''' per field. Any value whose flag is False is printed as "-", and altitude follows HasGps.
    ''' </summary>
    Public Sub DebOutPhotoMetaFullByUid(uid As String)

        If String.IsNullOrEmpty(uid) Then Exit Sub

        Dim photoIndex As Integer
        Dim photoPath As String = ""
        Dim meta As T_PHOTO_META = Nothing

        If Not TryResolvePhotoByUid(uid, photoIndex, photoPath, meta, requireFileExists:=False) Then
            CM.DebOut($"[PHT][EXIF] uid={uid} photo not linked", CM.LVL_DEBUG)
            Exit Sub
        End If

        CM.DebOut($"[PHT][EXIF] uid={uid} idx={photoIndex}", CM.LVL_DEBUG)
        CM.DebOut($"[PHT][EXIF] FilePath={meta.FilePath}", CM.LVL_DEBUG)

        CM.DebOut($"[PHT][EXIF] Exif.GPSInfo.GPSLatitude " &
              $"has={meta.HasGps} val={If(meta.HasGps, meta.Latitude.ToString(), "-")}",
              CM.LVL_DEBUG)

        CM.DebOut($"[PHT][EXIF] Exif.GPSInfo.GPSLongitude " &
              $"has={meta.HasGps} val={If(meta.HasGps, meta.Longitude.ToString(), "-")}",
              CM.LVL_DEBUG)

        CM.DebOut($"[PHT][EXIF] Exif.GPSInfo.GPSAltitude " &
              $"val={If(meta.HasGps, meta.Elevation.ToString(), "-")}",
              CM.LVL_DEBUG)

        CM.DebOut($"[PHT][EXIF] Exif.GPSInfo.GPSImgDirection " &
              $"has={meta.HasHeading} val={If(meta.HasHeading, meta.HeadingDeg.ToString(), "-")}",
              CM.LVL_DEBUG)

        CM.DebOut($"[PHT][EXIF] Exif.GPSInfo.GPSDateStamp/GPSTimeStamp " &
              $"has={meta.HasGpsTime} val={If(meta.HasGpsTime, meta.GpsTimeUtc.ToString("yyyy-MM-dd HH:mm:ss 'UTC'"), "-")}",
              CM.LVL_DEBUG)

        CM.DebOut($"[PHT][EXIF] Exif.Photo.DateTimeOriginal " &
              $"has={meta.HasShootTime} val={If(meta.HasShootTime, meta.ShootTimeLocal.ToString("yyyy-MM-dd HH:mm:ss"), "-")}",
              CM.LVL_DEBUG)

        CM.DebOut($"[PHT][EXIF] TimeUtc(hasGpsOnly) " &
              $"has={meta.HasTime} val={If(meta.HasTime, meta.TimeUtc.ToString("yyyy-MM-dd HH:mm:ss 'UTC'"), "-")}",
              CM.LVL_DEBUG)

        CM.DebOut($"[PHT][EXIF] SortTimeUtc=" &
                  $"{If(meta.SortTimeUtc <> Date.MinValue, meta.SortTimeUtc.ToString("yyyy-MM-dd HH:mm:ss 'UTC'"), "-")}",
                  CM.LVL_DEBUG)

        CM.DebOut($"[PHT][EXIF] XMP.dc:title " &
              $"val={If(String.IsNullOrEmpty(meta.Label), "-", meta.Label)}",
              CM.LVL_DEBUG)

        CM.DebOut($"[PHT][EXIF] XMP.dc:description " &
              $"val={If(String.IsNullOrEmpty(meta.Description), "-", meta.Description)}",
              CM.LVL_DEBUG)

    End Sub

    ''' <summary>
    ''' Writes the linked photo's file name into the Label or Desc field of each linked point,
    ''' chosen by targetField. Here "linked" means present in PointToPhotoMap, whatever the link
    ''' type. Uids written last time but no longer linked get that field cleared, both in the Tag
    ''' object and in the column when it exists.
    ''' </summary>
    Public Sub UpdatePhotoTextByUid(lvw As ListView, targetField As Integer)

        If lvw Is Nothing OrElse targetField = GPX_TEXT_NONE Then Exit Sub

        Dim currentLinkedUids As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If PointToPhotoMap IsNot Nothing Then
            For Each uid As String In PointToPhotoMap.Keys
                If uid = "" Then Continue For
                currentLinkedUids.Add(uid)
            Next
        End If

        ProgressHub.PROGRESS_BEGIN("Updating Photo Link FileName", False, "MAP", False)

        lvw.BeginUpdate()
        lvw.SuspendLayout()
        Try

            Dim total As Integer = LastPhotoTextUids.Count + currentLinkedUids.Count
            Dim current As Integer = 0

            For Each uid As String In LastPhotoTextUids
                If Not currentLinkedUids.Contains(uid) Then
                    If uid = "" Then Continue For
                    If Not lvw.Items.ContainsKey(uid) Then Continue For

                    Dim item As ListViewItem = lvw.Items(uid)
                    If item Is Nothing Then Continue For

                    Dim pt As frmMain.T_GPX_LISTITEM = TryCast(item.Tag, frmMain.T_GPX_LISTITEM)
                    If pt Is Nothing Then Continue For

                    ' Only LABEL and DESC are handled; any other targetField ends the pass at
                    ' once.
                    Select Case targetField
                        Case GPX_TEXT_LABEL
                            pt.Label = ""
                            item.Tag = pt
                            If item.SubItems.Count > Globals.LVW_LABL Then item.SubItems(Globals.LVW_LABL).Text = ""
                        Case GPX_TEXT_DESC
                            pt.Description = ""
                            item.Tag = pt
                            If item.SubItems.Count > Globals.LVW_DESC Then item.SubItems(Globals.LVW_DESC).Text = ""
                        Case Else
                            Exit For
                    End Select

                    current += 1
                    ProgressHub.PROGRESS_UPDATEEX(current, total, "Updating Photo Link FileName",
                                          5, False, "MAP", False, 100)

                End If
            Next

            For Each uid As String In currentLinkedUids
                If uid = "" Then Continue For
                If Not lvw.Items.ContainsKey(uid) Then Continue For

                Dim item As ListViewItem = lvw.Items(uid)
                If item Is Nothing Then Continue For

                Dim pt As frmMain.T_GPX_LISTITEM = TryCast(item.Tag, frmMain.T_GPX_LISTITEM)
                If pt Is Nothing Then Continue For

                ' newV is "" when the uid cannot be resolved, and that "" then overwrites the
                ' field. Unchanged values are skipped: a Label already showing IMG_0001.JPG is
                ' left alone when newV is the same.
                Dim newV As String = GetPhotoFileNameByUid(uid)

                Select Case targetField
                    Case GPX_TEXT_LABEL
                        If pt.Label <> newV Then
                            pt.Label = newV
                            item.Tag = pt
                            If item.SubItems.Count > Globals.LVW_LABL Then item.SubItems(Globals.LVW_LABL).Text = newV
                        End If
                    Case GPX_TEXT_DESC
                        If pt.Description <> newV Then
                            pt.Description = newV
                            item.Tag = pt
                            If item.SubItems.Count > Globals.LVW_DESC Then item.SubItems(Globals.LVW_DESC).Text = newV
                        End If
                    Case Else
                        Exit For
                End Select

                current += 1
                ProgressHub.PROGRESS_UPDATEEX(current, total, "Updating Photo Link FileName",
                                              5, False, "MAP", False, 100)
            Next

            LastPhotoTextUids = currentLinkedUids

        Finally
            lvw.ResumeLayout()
            lvw.EndUpdate()
            ProgressHub.PROGRESS_END("Updating Photo Link FileName", False, "MAP", False)
        End Try

    End Sub

    ''' <summary>
    ''' True only when the uid resolves and the photo has a GPS timestamp. requireFileExists
    ''' defaults to False here, unlike TryResolvePhotoByUid.
    ''' </summary>
    Public Function HasPhotoGpsTimeByUid(uid As String,
                                     Optional requireFileExists As Boolean = False) As Boolean

        Dim photoIndex As Integer
        Dim photoPath As String = ""
        Dim meta As T_PHOTO_META = Nothing

        If Not TryResolvePhotoByUid(uid, photoIndex, photoPath, meta, requireFileExists) Then
            Return False
        End If

        If meta Is Nothing Then Return False

        Return meta.HasGpsTime
    End Function

    ''' <summary>
    ''' gpsTimeUtc is Date.MinValue on every False return.
    ''' </summary>
    Public Function TryGetPhotoGpsTimeUtcByUid(uid As String,
                                           ByRef gpsTimeUtc As Date,
                                           Optional requireFileExists As Boolean = False) As Boolean

        gpsTimeUtc = Date.MinValue

        Dim photoIndex As Integer
        Dim photoPath As String = ""
        Dim meta As T_PHOTO_META = Nothing

        If Not TryResolvePhotoByUid(uid, photoIndex, photoPath, meta, requireFileExists) Then
            Return False
        End If

        If meta Is Nothing Then Return False
        If Not meta.HasGpsTime Then Return False

        gpsTimeUtc = meta.GpsTimeUtc
        Return True
    End Function

    ''' <summary>
    ''' Follows the same pattern as HasPhotoGpsTimeByUid, but for the image direction.
    ''' </summary>
    Public Function HasPhotoHeadingByUid(uid As String,
                                     Optional requireFileExists As Boolean = False) As Boolean

        Dim photoIndex As Integer
        Dim photoPath As String = ""
        Dim meta As T_PHOTO_META = Nothing

        If Not TryResolvePhotoByUid(uid, photoIndex, photoPath, meta, requireFileExists) Then
            Return False
        End If

        If meta Is Nothing Then Return False

        Return meta.HasHeading
    End Function

    ''' <summary>
    ''' headingDeg is 0.0 on every False return, so only the return value tells a heading of 0
    ''' degrees from a missing one.
    ''' </summary>
    Public Function TryGetPhotoHeadingDegByUid(uid As String,
                                            ByRef headingDeg As Double,
                                            Optional requireFileExists As Boolean = False) As Boolean

        headingDeg = 0.0

        Dim photoIndex As Integer
        Dim photoPath As String = ""
        Dim meta As T_PHOTO_META = Nothing

        If Not TryResolvePhotoByUid(uid, photoIndex, photoPath, meta, requireFileExists) Then
            Return False
        End If

        If meta Is Nothing Then Return False
        If Not meta.HasHeading Then Return False

        headingDeg = meta.HeadingDeg
        Return True
    End Function

    ''' <summary>
    ''' Builds one flag per ListView row, aligned with lvw.Items, True when the row's Name is a key
    ''' of PointToPhotoMap. An empty ListView gives an empty array, and an empty map gives all
    ''' False.
    ''' </summary>
    Public Function BuildHasPhotoLinkArrayFromListView(lvw As ListView) As Boolean()

        If lvw Is Nothing Then Return Array.Empty(Of Boolean)()

        Dim count As Integer = lvw.Items.Count
        If count <= 0 Then Return Array.Empty(Of Boolean)()

        Dim hasPhotoLink(0 To count - 1) As Boolean

        If PointToPhotoMap Is Nothing OrElse PointToPhotoMap.Count = 0 Then
            Return hasPhotoLink
        End If

        For i As Integer = 0 To count - 1
            Dim uid As String = lvw.Items(i).Name
            If uid = "" Then Continue For

            If PointToPhotoMap.ContainsKey(uid) Then
                hasPhotoLink(i) = True
            End If
        Next

        Return hasPhotoLink
    End Function

    ''' <summary>
    ''' The list path is wrapped in double quotes so a path containing spaces stays one argument.
    ''' </summary>
    Private Function BuildExifToolArgs(tmpList As String) As String
        Return EXIFTOOL_ARGS_BASE & """" & tmpList & """"
    End Function

    ''' <summary>
    ''' Reads metadata for all targets in one ExifTool run. It writes the paths to a temporary file,
    ''' starts the tool with EXIFTOOL_ARGS_BASE plus that file, and waits with a timeout while the
    ''' UI keeps running. It then parses one output row per target. A failed start, a timeout or a
    ''' non-zero exit gives an empty list, while an exception keeps the rows parsed before it. The
    ''' result replaces PhotoList, and the Finally tries to delete the temporary file.
    ''' </summary>
    Public Function LoadPhotoMetaListByExifTool(folder As String, tz As TimeZoneInfo, PROG_OUT As String,
                                                exifToolPath As String,
                                                Optional cb As Action(Of Integer, String) = Nothing,
                                                Optional includeSubfolders As Boolean = False,
                                                Optional targetsIn As List(Of String) = Nothing) As List(Of T_PHOTO_META)

        Dim list As New List(Of T_PHOTO_META)

        If String.IsNullOrEmpty(folder) OrElse Not System.IO.Directory.Exists(folder) Then
            PhotoList = list
            Return list
        End If

        If String.IsNullOrEmpty(exifToolPath) OrElse Not System.IO.File.Exists(exifToolPath) Then
            CM.DebOut($"[PHT][EXF][NG] exiftool not found path={exifToolPath}", CM.LVL_DEBUG)
            PhotoList = list
            Return list
        End If

        Dim targets As List(Of String)

        ' A list supplied by the caller is used as is, so LoadPhotoMetaList does not scan the
        ' folder a second time.
        If targetsIn IsNot Nothing Then
            targets = targetsIn
        Else
            targets = CollectTargetPhotoFiles(folder, includeSubfolders)
        End If

        If targets.Count <= 0 Then
            PhotoList = list
            Return list
        End If

        Dim tmpList As String = System.IO.Path.GetTempFileName()

        Try
            ' Writes one path per line in UTF-8 without a byte-order mark, matching the -charset
            ' filename=utf8 option so non-ASCII names reach the tool unchanged.
            System.IO.File.WriteAllLines(tmpList, targets, New UTF8Encoding(encoderShouldEmitUTF8Identifier:=False))

            Dim args As String = BuildExifToolArgs(tmpList)

            Dim psi As New ProcessStartInfo With {
            .FileName = exifToolPath,
            .Arguments = args,
            .UseShellExecute = False,
            .RedirectStandardOutput = True,
            .RedirectStandardError = True,
            .CreateNoWindow = True,
            .StandardOutputEncoding = Encoding.UTF8,
            .StandardErrorEncoding = Encoding.UTF8
        }

            Using p As Process = Process.Start(psi)

                ' Process.Start can return Nothing; the empty list is then published and returned.
                If p Is Nothing Then
                    PhotoList = list
                    Return list
                End If

                ' Both streams are read asynchronously from the start; reading them one after the
                ' other could leave the tool blocked writing to a full pipe.
                Dim tOut As Task(Of String) = p.StandardOutput.ReadToEndAsync()
                Dim tErr As Task(Of String) = p.StandardError.ReadToEndAsync()

                Dim sw As Stopwatch = Stopwatch.StartNew()

                ' Polls every 20 ms until the process has exited and both streams are fully read.
                ' Application.DoEvents keeps the UI processing messages meanwhile, and
                ' Globals.EXIFTOOL_BATCH_TIMEOUT_MS caps the wait.
                Do While Not p.HasExited OrElse Not tOut.IsCompleted OrElse Not tErr.IsCompleted
                    If sw.ElapsedMilliseconds >= Globals.EXIFTOOL_BATCH_TIMEOUT_MS Then Exit Do

                    Application.DoEvents()
                    Thread.Sleep(20)
                Loop

                ' On timeout the process is killed and given up to 2 seconds to exit, and the
                ' reads get up to 2 more seconds. Any errors are ignored before the empty list is
                ' returned.
                If Not p.HasExited OrElse Not tOut.IsCompleted OrElse Not tErr.IsCompleted Then
                    Try
                        p.Kill()
                        p.WaitForExit(2000)
                    Catch
                    End Try

                    Try
                        Task.WaitAll(New Task() {tOut, tErr}, 2000)
                    Catch
                    End Try

                    CM.DebOut("[PHT][EXF][ERR] timeout", CM.LVL_DEBUG)

                    PhotoList = list
                    Return list
                End If

                Dim stdout As String = tOut.GetAwaiter().GetResult()
                Dim stderr As String = tErr.GetAwaiter().GetResult()

                ' A non-zero exit discards all output, including rows for files that were read.
                If p.ExitCode <> 0 Then
                    CM.DebOut("[PHT][EXF][ERR] " &
                   $"exit={p.ExitCode} {stderr}",
                   CM.LVL_DEBUG)

                    PhotoList = list
                    Return list
                End If

                ' Blank lines are dropped, and both CRLF and LF endings are accepted.
                Dim retLines() As String = stdout.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)

                ' Rows are paired with targets by position, since -T prints one row per file in
                ' list order. When the counts differ only the smaller count is used; for example,
                ' 98 rows for 100 targets parses 98.
                Dim targetLineCount As Integer = Math.Min(retLines.Length, targets.Count)
                If retLines.Length <> targets.Count Then
                    CM.DebOut($"[PHT][EXF][WARN] lines={retLines.Length} targets={targets.Count} use={targetLineCount}",
                          CM.LVL_DEBUG)
                End If

                For i As Integer = 0 To targetLineCount - 1

                    If cb IsNot Nothing AndAlso targetLineCount > 0 Then
                        ' Progress again tops out at 70; for example, row 5 of 20 reports
                        ' CInt(17.5) = 18.
                        Dim percent As Integer = CInt(((i + 1) * 70) / targetLineCount)
                        cb(percent, "Loading Photo Metadata")
                    End If

                    Dim m As T_PHOTO_META = ParseExifToolTabLine(retLines(i), targets(i))
                    If m Is Nothing Then Continue For

                    ' Applies the same time rule as ReadPhotoMeta: only a GPS timestamp fills
                    ' TimeUtc and SortTimeUtc.
                    If m.HasGpsTime Then
                        m.TimeUtc = m.GpsTimeUtc
                        m.SortTimeUtc = m.GpsTimeUtc
                        m.HasTime = True
                    Else
                        m.HasTime = False
                        m.SortTimeUtc = Date.MinValue
                    End If

                    If m.HasGps OrElse m.HasGpsTime OrElse m.HasShootTime Then
                        list.Add(m)
                    Else
                        CM.DebOut($"[PHT][EXF][SKP][NOMETA:{m.FilePath}]", CM.LVL_DEBUG)
                    End If

                Next

            End Using

        Catch ex As Exception
            ' Any exception, including one from writing the list file, ends the run. The rows
            ' parsed so far stay in list and are still published below.
            CM.DebOut($"[ERR][PHT][EXF][META][{ex.Message}]", CM.LVL_DEBUG)

        Finally
            Try
                If System.IO.File.Exists(tmpList) Then
                    System.IO.File.Delete(tmpList)
                End If
            Catch
            End Try
        End Try

        PhotoList = list
        Return list
    End Function

    ''' <summary>
    ''' Lists files under folder whose lower-cased extension PhotoExtJudge.IsTargetExt accepts;
    ''' files without an extension are skipped. The order is that of Directory.EnumerateFiles, and
    ''' both loaders and the ExifTool list file keep it.
    ''' </summary>
    Private Function CollectTargetPhotoFiles(folder As String, includeSubfolders As Boolean) As List(Of String)
        Dim out As New List(Of String)

        If String.IsNullOrEmpty(folder) OrElse Not System.IO.Directory.Exists(folder) Then
            Return out
        End If

        Dim searchOpt As System.IO.SearchOption =
        If(includeSubfolders, SearchOption.AllDirectories, SearchOption.TopDirectoryOnly)

        For Each f As String In System.IO.Directory.EnumerateFiles(folder, "*.*", searchOpt)
            Dim ext As String = System.IO.Path.GetExtension(f)
            If String.IsNullOrEmpty(ext) Then Continue For
            ext = ext.ToLowerInvariant()
            If Not PhotoExtJudge.IsTargetExt(ext) Then Continue For
            out.Add(f)
        Next

        Return out
    End Function

    ''' <summary>
    ''' Splits one -T row on tabs. The columns follow EXIFTOOL_ARGS_BASE: 0 latitude, 1 longitude, 2
    ''' altitude, 3 image direction, 4 GPS date and time, 5 DateTimeOriginal, 6 title, 7
    ''' description. A missing tag prints "-", which fails every numeric and date parse, so its flag
    ''' stays False.
    ''' </summary>
    Private Function ParseExifToolTabLine(line As String, filePath As String) As T_PHOTO_META

        If String.IsNullOrEmpty(line) Then Return Nothing

        Dim f() As String = line.Split(ControlChars.Tab)
        If f.Length < 1 Then Return Nothing

        Dim m As New T_PHOTO_META
        m.FilePath = filePath
        m.HasGps = False

        Dim lat As Double
        Dim lon As Double
        ' Both coordinates must parse; a row with only one of them leaves HasGps False.
        If f.Length > 1 AndAlso
           Double.TryParse(f(0), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, lat) AndAlso
           Double.TryParse(f(1), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, lon) Then
            m.Latitude = lat
            m.Longitude = lon
            m.HasGps = True
        End If

        ' TryParse writes straight into m.Elevation and sets it to 0 when the text does not parse,
        ' so a missing altitude reads as 0.
        If f.Length > 2 AndAlso Double.TryParse(f(2), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, m.Elevation) Then
        End If

        m.HasHeading = False
        If f.Length > 3 AndAlso Double.TryParse(f(3), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, m.HeadingDeg) Then
            m.HasHeading = True
        End If

        m.HasGpsTime = False
        If f.Length > 4 AndAlso
           TryParseExifToolGpsDateTimeUtc(f(4), m.GpsTimeUtc) Then
            m.HasGpsTime = True
        End If

        m.HasShootTime = False
        If f.Length > 5 AndAlso
           TryParseExifToolDateTimeOriginalLocal(f(5), m.ShootTimeLocal) Then
            m.HasShootTime = True
        End If

        ' The table prints "-" for a missing tag. That leaves Label and Description Nothing, as
        ' the built-in reader does.
        If f.Length > 6 AndAlso f(6) <> "-" Then m.Label = f(6)
        If f.Length > 7 AndAlso f(7) <> "-" Then m.Description = f(7)

        Return m

    End Function

    ''' <summary>
    ''' Accepts only the exact shape year:month:day hour:minute:second followed by a literal Z,
    ''' after trimming. Any other shape, such as one with fractional seconds, returns False with
    ''' dtUtc at Date.MinValue.
    ''' </summary>
    Private Function TryParseExifToolGpsDateTimeUtc(text As String, ByRef dtUtc As Date) As Boolean

        dtUtc = Date.MinValue
        If String.IsNullOrEmpty(text) Then Return False

        Dim dt As Date
        If DateTime.TryParseExact(
        text.Trim(),
        "yyyy:MM:dd HH:mm:ss'Z'",
        CultureInfo.InvariantCulture,
        DateTimeStyles.AssumeUniversal Or DateTimeStyles.AdjustToUniversal,
        dt) Then

            ' SpecifyKind makes the Utc kind explicit on the returned value.
            dtUtc = DateTime.SpecifyKind(dt, DateTimeKind.Utc)
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Uses the same exact-format parse without the Z; DateTimeStyles.None leaves the value
    ''' unconverted, as a camera-local reading.
    ''' </summary>
    Private Function TryParseExifToolDateTimeOriginalLocal(text As String, ByRef dtLocal As Date) As Boolean

        dtLocal = Date.MinValue
        If String.IsNullOrEmpty(text) Then Return False

        Dim dt As Date
        If DateTime.TryParseExact(
        text.Trim(),
        "yyyy:MM:dd HH:mm:ss",
        CultureInfo.InvariantCulture,
        DateTimeStyles.None,
        dt) Then

            dtLocal = dt
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' An empty Globals.oldPhotoLinkFolder counts as no photo link; msg is passed to CM.ErrMsg
    ''' unless msg is "".
    ''' </summary>
    Public Function isPhotoLink(Optional msg As String = "Photo link is not set.") As Boolean

        If Globals.oldPhotoLinkFolder = "" Then
            If msg <> "" Then CM.ErrMsg(msg, "")
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Clears all links first and then the folder marker, so isPhotoLink returns False afterwards.
    ''' </summary>
    Public Sub PhotoLinkClear(lvw As ListView, mapform As frmMap)

        ClearAllPhotoLinks(lvw, mapform)
        Globals.oldPhotoLinkFolder = ""

    End Sub

End Module
