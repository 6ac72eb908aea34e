' Screens a file the user picked for import before it is parsed, returning a result that holds an
' error code which GetFileCheckMessage turns into a user-facing message. CheckImportFile runs the
' checks in a fixed order: path and existence, extension for the chosen kind, size, then the first
' 4096 bytes for archive signatures and, for text kinds, binary content. Only then does it
' dispatch to a per-kind check that opens the file again. The message tables and size limits are
' read-only module state shared by the check and message paths.
Imports System.IO
Imports System.Text
Imports System.Text.Json
Imports System.Xml

Public Module FileCheckModule
    ''' <summary>
    ''' Limits are in kilobytes, and callers multiply by 1024 before comparing to byte lengths.
    ''' 40960 KB is 41943040 bytes, which GetFileCheckMessage shows as 40 MB.
    ''' </summary>
    Public Const GPX_MAX_FILE_KB As Long = 40960
    Public Const NMEA_MAX_FILE_KB As Long = 40960
    Public Const JSON_MAX_FILE_KB As Long = 4096
    ''' <summary>
    ''' 4096 KB times 1024 gives 4194304 bytes.
    ''' </summary>
    Public Const JSON_MAX_FILE_BYTES As Long = JSON_MAX_FILE_KB * 1024

    ''' <summary>
    ''' The numeric values matter to anyone storing or comparing codes as integers: PATH_EMPTY is 1
    ''' through FILE_TOO_LARGE at 8, while 9 and 10 are unassigned.
    ''' </summary>
    Public Enum E_FILE_CHECK_ERROR
        OK = 0
        PATH_EMPTY
        FILE_NOT_FOUND
        UNSUPPORTED_EXTENSION
        EMPTY_FILE
        READ_FAILED
        COMPRESSED_FILE
        BINARY_FILE
        FILE_TOO_LARGE

        ''' <summary>
        ''' The explicit 11 restarts numbering, so the format-specific codes run from 11
        ''' (INVALID_GPX) to 17 (INVALID_BITMAP).
        ''' </summary>
        INVALID_GPX = 11
        INVALID_NMEA
        INVALID_JSON
        INVALID_GEOJSON
        INVALID_PNG
        NO_NMEA_POSITION
        INVALID_BITMAP
    End Enum

    Public Enum E_IMPORT_FILE_KIND
        GPX = 1
        NMEA
        JSON
        GEOJSON
        PNG
        BITMAP
    End Enum

    ''' <summary>
    ''' IsOk and ErrorCode are filled only through OkCheck and FailCheck, so IsOk is True exactly
    ''' when ErrorCode is OK for results built here.
    ''' </summary>
    Public Structure T_FILE_CHECK_RESULT
        Public IsOk As Boolean
        Public ErrorCode As E_FILE_CHECK_ERROR
    End Structure

    ''' <summary>
    ''' Holds no entry for OK or UNSUPPORTED_EXTENSION, because GetFileCheckMessage answers those
    ''' before it consults this table.
    ''' </summary>
    Private ReadOnly m_MsgTable As New Dictionary(Of E_FILE_CHECK_ERROR, String) From {
        {E_FILE_CHECK_ERROR.PATH_EMPTY, "File path is empty."},
        {E_FILE_CHECK_ERROR.FILE_NOT_FOUND, "File not found."},
        {E_FILE_CHECK_ERROR.EMPTY_FILE, "File is empty."},
        {E_FILE_CHECK_ERROR.READ_FAILED, "The file could not be read."},
        {E_FILE_CHECK_ERROR.COMPRESSED_FILE, "Compressed files are not supported." & vbCrLf & "Extract the file and select the original file."},
        {E_FILE_CHECK_ERROR.BINARY_FILE, "This file is not a supported text file."},
        {E_FILE_CHECK_ERROR.FILE_TOO_LARGE, "The file is too large."},
        {E_FILE_CHECK_ERROR.INVALID_GPX, "Unsupported or invalid GPX format." & vbCrLf & "Turbo GPX supports GPX 1.0 / 1.1 with correct namespace."},
        {E_FILE_CHECK_ERROR.INVALID_NMEA, "Unsupported or invalid NMEA format." & vbCrLf & "No supported NMEA sentences were found."},
        {E_FILE_CHECK_ERROR.INVALID_JSON, "Invalid JSON file."},
        {E_FILE_CHECK_ERROR.INVALID_GEOJSON, "Invalid GeoJSON file."},
        {E_FILE_CHECK_ERROR.INVALID_PNG, "Invalid PNG file."},
        {E_FILE_CHECK_ERROR.NO_NMEA_POSITION, "No NMEA position records were found."},
        {E_FILE_CHECK_ERROR.INVALID_BITMAP, "Invalid image file."}
    }

    ''' <summary>
    ''' Keyed by import kind rather than error, because the extension message has to name the
    ''' extensions accepted for that kind. The lists must stay in step with IsAllowedExtension.
    ''' </summary>
    Private ReadOnly m_ExtMsgTable As New Dictionary(Of E_IMPORT_FILE_KIND, String) From {
        {E_IMPORT_FILE_KIND.GPX, "Unsupported file extension for GPX import." & vbCrLf & "Select a .gpx file."},
        {E_IMPORT_FILE_KIND.NMEA, "Unsupported file extension for NMEA import." & vbCrLf & "Select a .nmea, .log, or .txt file."},
        {E_IMPORT_FILE_KIND.JSON, "Unsupported file extension for JSON import." & vbCrLf & "Select a .json file."},
        {E_IMPORT_FILE_KIND.GEOJSON, "Unsupported file extension for GeoJSON import." & vbCrLf & "Select a .geojson or .json file."},
        {E_IMPORT_FILE_KIND.PNG, "Unsupported file extension for PNG import." & vbCrLf & "Select a .png file."},
        {E_IMPORT_FILE_KIND.BITMAP, "Unsupported file extension for image file." & vbCrLf & "Select a .bmp, .png, .jpg, .jpeg, .gif, .tif, .tiff, or .ico file."}
    }

    ''' <summary>
    ''' Returns an empty string for OK. The rest follows a fixed precedence: kind-specific extension
    ''' text, kind-specific size text, the general table, and finally a generic fallback.
    ''' </summary>
    Public Function GetFileCheckMessage(err As E_FILE_CHECK_ERROR, fileKind As E_IMPORT_FILE_KIND) As String
        If err = E_FILE_CHECK_ERROR.OK Then
            Return ""
        End If

        ' A kind with no table entry still gets a generic extension message rather than falling
        ' into the general table.
        If err = E_FILE_CHECK_ERROR.UNSUPPORTED_EXTENSION Then
            If m_ExtMsgTable.ContainsKey(fileKind) Then
                Return m_ExtMsgTable(fileKind)
            End If

            Return "Unsupported file extension."
        End If

        ' The size is computed from the constants, so changing a limit updates the text. For GPX,
        ' 40960 \ 1024 gives "40 MB". JSON and GeoJSON share one limit and show it in KB. PNG and
        ' BITMAP match no case and fall through to the table's generic "The file is too large."
        If err = E_FILE_CHECK_ERROR.FILE_TOO_LARGE Then
            Select Case fileKind
                Case E_IMPORT_FILE_KIND.GPX
                    Return "The GPX file is too large." & vbCrLf & "Maximum size: " & (GPX_MAX_FILE_KB \ 1024).ToString() & " MB"
                Case E_IMPORT_FILE_KIND.NMEA
                    Return "The NMEA file is too large." & vbCrLf & "Maximum size: " & (NMEA_MAX_FILE_KB \ 1024).ToString() & " MB"
                Case E_IMPORT_FILE_KIND.JSON,
                      E_IMPORT_FILE_KIND.GEOJSON
                    Return "The JSON file is too large." & vbCrLf & "Maximum size: " & JSON_MAX_FILE_KB.ToString() & " KB"
            End Select
        End If

        ' Reached for every other error code, and also for FILE_TOO_LARGE with a kind that has no
        ' size text.
        If m_MsgTable.ContainsKey(err) Then
            Return m_MsgTable(err)
        End If

        Return "Unsupported or invalid file."
    End Function

    ''' <summary>
    ''' Stops at the first failure, so the returned code names only the earliest problem. Cheap
    ''' checks on the path and metadata come before any read, and the per-kind content check runs
    ''' last.
    ''' </summary>
    Public Function CheckImportFile(filePath As String, fileKind As E_IMPORT_FILE_KIND) As T_FILE_CHECK_RESULT
        Dim ext As String = ""
        Dim fi As FileInfo = Nothing
        Dim head() As Byte = Nothing
        Dim archiveName As String = ""

        If String.IsNullOrWhiteSpace(filePath) Then
            CM.DebOut($"[FCK][PAT][EMP][K:{CInt(fileKind)}]", CM.LVL_DEBUG)
            Return FailCheck(E_FILE_CHECK_ERROR.PATH_EMPTY)
        End If

        If Not File.Exists(filePath) Then
            CM.DebOut($"[FCK][PAT][NFD][K:{CInt(fileKind)}][PATH:{filePath}]", CM.LVL_DEBUG)
            Return FailCheck(E_FILE_CHECK_ERROR.FILE_NOT_FOUND)
        End If

        ' The extension is lowercased so that ".GPX" and ".gpx" compare equal. A file with no
        ' extension becomes "", which no kind accepts.
        ext = Path.GetExtension(filePath)
        If String.IsNullOrWhiteSpace(ext) Then
            ext = ""
        Else
            ext = ext.ToLowerInvariant()
        End If

        If Not IsAllowedExtension(ext, fileKind) Then
            CM.DebOut($"[FCK][EXT][NG][K:{CInt(fileKind)}][EXT:{ext}][PATH:{filePath}]", CM.LVL_DEBUG)
            Return FailCheck(E_FILE_CHECK_ERROR.UNSUPPORTED_EXTENSION)
        End If

        ' FileInfo, the length checks and the head read share one Try, so any I/O exception here
        ' becomes READ_FAILED instead of a format error.
        Try
            fi = New FileInfo(filePath)

            ' A zero-byte file is rejected before the size cap and before the head read.
            ' ReadHeadBytes would return an empty array for it anyway.
            If fi.Length <= 0 Then
                CM.DebOut($"[FCK][LEN][ZER][K:{CInt(fileKind)}][PATH:{filePath}]", CM.LVL_DEBUG)
                Return FailCheck(E_FILE_CHECK_ERROR.EMPTY_FILE)
            End If

            ' GetMaxFileSizeKb returns 0 for PNG and BITMAP, and the maxSizeKb > 0 guard turns
            ' that 0 into no size limit. For GPX, a file of 41943041 bytes exceeds 40960 * 1024
            ' and fails.
            Dim maxSizeKb As Long = GetMaxFileSizeKb(fileKind)
            If maxSizeKb > 0 AndAlso fi.Length > maxSizeKb * 1024 Then
                CM.DebOut($"[FCK][LEN][MAX][K:{CInt(fileKind)}][LEN:{fi.Length}][MAXKB:{maxSizeKb}]", CM.LVL_DEBUG)
                Return FailCheck(E_FILE_CHECK_ERROR.FILE_TOO_LARGE)
            End If

            ' The 4096 bytes read here feed both the archive test and the binary test that follow.
            head = ReadHeadBytes(filePath, 4096)
        Catch ex As Exception
            CM.DebOut($"[FCK][RED][ERR][K:{CInt(fileKind)}][PATH:{filePath}][MSG:{ex.Message}]", CM.LVL_DEBUG)
            Return FailCheck(E_FILE_CHECK_ERROR.READ_FAILED)
        End Try

        ' Archive detection comes before the binary test, so a compressed file reports
        ' COMPRESSED_FILE, not the less helpful BINARY_FILE. It runs for image kinds too.
        archiveName = DetectArchiveName(head)
        If archiveName <> "" Then
            CM.DebOut($"[FCK][ARC][{archiveName}][K:{CInt(fileKind)}][PATH:{filePath}]", CM.LVL_DEBUG)
            Return FailCheck(E_FILE_CHECK_ERROR.COMPRESSED_FILE)
        End If

        ' Image kinds skip this test because their content is binary by nature.
        If IsTextFileKind(fileKind) AndAlso IsProbablyBinary(head) Then
            CM.DebOut($"[FCK][BIN][TXT][K:{CInt(fileKind)}][PATH:{filePath}]", CM.LVL_DEBUG)
            Return FailCheck(E_FILE_CHECK_ERROR.BINARY_FILE)
        End If

        Select Case fileKind
            Case E_IMPORT_FILE_KIND.GPX
                Return CheckGpxFile(filePath)
            Case E_IMPORT_FILE_KIND.NMEA
                ' The sentences are checked while they are read (InputTextFileProc), which reports
                ' INVALID_NMEA or NO_NMEA_POSITION.
                Return OkCheck()
            Case E_IMPORT_FILE_KIND.JSON
                Return CheckJsonFile(filePath)
            Case E_IMPORT_FILE_KIND.GEOJSON
                Return CheckGeoJsonFile(filePath)
            Case E_IMPORT_FILE_KIND.PNG
                Return CheckPngFile(filePath)
            Case E_IMPORT_FILE_KIND.BITMAP
                Return CheckBitmapFile(filePath)
        End Select

        ' Reached only for a kind value outside the enum's members, since every defined kind
        ' returns inside the Select.
        CM.DebOut($"[FCK][KND][NG][K:{CInt(fileKind)}][PATH:{filePath}]", CM.LVL_DEBUG)
        Return FailCheck(E_FILE_CHECK_ERROR.UNSUPPORTED_EXTENSION)
    End Function

    ''' <summary>
    ''' Reads only up to the first element and checks that root against the GPX header rules. The
    ''' rest of the document is never parsed here, so a later syntax error still passes.
    ''' </summary>
    Private Function CheckGpxFile(filePath As String) As T_FILE_CHECK_RESULT
        Try
            ' Prohibiting DTDs makes a document containing one throw, and that throw ends in the
            ' Catch as INVALID_GPX. With no resolver, no external resources are fetched.
            Dim settings As New XmlReaderSettings With {
                .DtdProcessing = DtdProcessing.Prohibit,
                .XmlResolver = Nothing,
                .IgnoreComments = True,
                .IgnoreWhitespace = True
            }

            Using xr As XmlReader = XmlReader.Create(filePath, settings)
                While xr.Read()
                    If xr.NodeType = XmlNodeType.Element Then
                        ' GetAttribute returns Nothing when there is no version attribute, and
                        ' ValidateGpxHeader then rejects it.
                        If Not ValidateGpxHeader(xr.LocalName, xr.GetAttribute("version"), xr.NamespaceURI) Then
                            CM.DebOut($"[FCK][GPX][HDR][NG][PATH:{filePath}]", CM.LVL_DEBUG)
                            Return FailCheck(E_FILE_CHECK_ERROR.INVALID_GPX)
                        End If

                        Return OkCheck()
                    End If
                End While
            End Using

            ' Reached when the reader finds no element at all, for example a file holding only a
            ' declaration or comments.
            Return FailCheck(E_FILE_CHECK_ERROR.INVALID_GPX)
        Catch ex As Exception
            CM.DebOut($"[FCK][GPX][ERR][PATH:{filePath}][MSG:{ex.Message}]", CM.LVL_DEBUG)
            Return FailCheck(E_FILE_CHECK_ERROR.INVALID_GPX)
        End Try
    End Function

    ''' <summary>
    ''' Parsing the whole text is the entire check. The document is disposed at once, and any
    ''' exception from reading or parsing is reported as INVALID_JSON.
    ''' </summary>
    Private Function CheckJsonFile(filePath As String) As T_FILE_CHECK_RESULT
        Try
            Using doc As JsonDocument = JsonDocument.Parse(ReadAllTextAuto(filePath))
            End Using

            Return OkCheck()
        Catch ex As Exception
            CM.DebOut($"[FCK][JSON][ERR][PATH:{filePath}][MSG:{ex.Message}]", CM.LVL_DEBUG)
            Return FailCheck(E_FILE_CHECK_ERROR.INVALID_JSON)
        End Try
    End Function

    ''' <summary>
    ''' Only the root is checked: it must be an object whose "type" property is a string naming a
    ''' GeoJSON type. Nested features and geometries are not inspected.
    ''' </summary>
    Private Function CheckGeoJsonFile(filePath As String) As T_FILE_CHECK_RESULT
        Dim root As JsonElement
        Dim typeElement As JsonElement
        Dim geoType As String = ""

        Try
            Using doc As JsonDocument = JsonDocument.Parse(ReadAllTextAuto(filePath))
                root = doc.RootElement

                If root.ValueKind <> JsonValueKind.Object Then
                    CM.DebOut($"[FCK][GEO][ROOT][NG][PATH:{filePath}][KIND:{root.ValueKind.ToString()}]", CM.LVL_DEBUG)
                    Return FailCheck(E_FILE_CHECK_ERROR.INVALID_GEOJSON)
                End If

                If Not root.TryGetProperty("type", typeElement) Then
                    CM.DebOut($"[FCK][GEO][TYP][MIS][PATH:{filePath}]", CM.LVL_DEBUG)
                    Return FailCheck(E_FILE_CHECK_ERROR.INVALID_GEOJSON)
                End If

                If typeElement.ValueKind <> JsonValueKind.String Then
                    CM.DebOut($"[FCK][GEO][TYP][KND][PATH:{filePath}][KIND:{typeElement.ValueKind.ToString()}]", CM.LVL_DEBUG)
                    Return FailCheck(E_FILE_CHECK_ERROR.INVALID_GEOJSON)
                End If

                ' The string is copied out inside the Using because JsonElement values become
                ' unusable once the JsonDocument is disposed.
                geoType = typeElement.GetString()
            End Using

            ' IsGeoJsonType compares case-sensitively, so "featurecollection" fails.
            If Not IsGeoJsonType(geoType) Then
                CM.DebOut($"[FCK][GEO][TYP][NG][PATH:{filePath}][TYPE:{geoType}]", CM.LVL_DEBUG)
                Return FailCheck(E_FILE_CHECK_ERROR.INVALID_GEOJSON)
            End If

            Return OkCheck()
        Catch ex As Exception
            CM.DebOut($"[FCK][GEO][ERR][PATH:{filePath}][MSG:{ex.Message}]", CM.LVL_DEBUG)
            Return FailCheck(E_FILE_CHECK_ERROR.INVALID_GEOJSON)
        End Try
    End Function

    ''' <summary>
    ''' Reads the file again, independently of CheckImportFile's head buffer. A read exception is
    ''' reported as INVALID_PNG, not READ_FAILED.
    ''' </summary>
    Private Function CheckPngFile(filePath As String) As T_FILE_CHECK_RESULT
        Try
            Dim head() As Byte = ReadHeadBytes(filePath, 8)

            If Not HasPngSignature(head) Then
                CM.DebOut($"[FCK][PNG][SIG][NG][PATH:{filePath}]", CM.LVL_DEBUG)
                Return FailCheck(E_FILE_CHECK_ERROR.INVALID_PNG)
            End If

            Return OkCheck()
        Catch ex As Exception
            CM.DebOut($"[FCK][PNG][ERR][PATH:{filePath}][MSG:{ex.Message}]", CM.LVL_DEBUG)
            Return FailCheck(E_FILE_CHECK_ERROR.INVALID_PNG)
        End Try
    End Function

    Private Function CheckBitmapFile(filePath As String) As T_FILE_CHECK_RESULT
        Dim fs As FileStream = Nothing
        Dim img As Image = Nothing

        Try
            fs = New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            ' The third argument asks the library to validate the image data, so a damaged file
            ' throws here rather than later. Any throw ends as INVALID_BITMAP.
            img = Image.FromStream(fs, False, True)

            ' The image is disposed before the stream because an image loaded from a stream can
            ' still depend on it.
            img.Dispose()
            fs.Dispose()

            Return OkCheck()
        Catch ex As Exception
            If img IsNot Nothing Then
                img.Dispose()
            End If

            If fs IsNot Nothing Then
                fs.Dispose()
            End If

            CM.DebOut($"[FCK][BMP][ERR][PATH:{filePath}][MSG:{ex.Message}]", CM.LVL_DEBUG)
            Return FailCheck(E_FILE_CHECK_ERROR.INVALID_BITMAP)
        End Try
    End Function

    ''' <summary>
    ''' Requires the element's local name to be exactly "gpx" and pairs each accepted version string
    ''' with one fixed namespace. Version "1.0" with the 1.1 namespace fails, as does any other
    ''' version, such as "1.2".
    ''' </summary>
    Private Function ValidateGpxHeader(localName As String, version As String, namespaceUri As String) As Boolean
        If localName <> "gpx" Then
            Return False
        End If

        If version = "1.0" Then
            Return (namespaceUri = "http://www.topografix.com/GPX/1/0")
        End If

        If version = "1.1" Then
            Return (namespaceUri = "http://www.topografix.com/GPX/1/1")
        End If

        Return False
    End Function

    ''' <summary>
    ''' Accepts the nine type names listed below, matching by exact ordinal string.
    ''' </summary>
    Private Function IsGeoJsonType(geoType As String) As Boolean
        Select Case geoType
            Case "FeatureCollection",
                 "Feature",
                 "Point",
                 "MultiPoint",
                 "LineString",
                 "MultiLineString",
                 "Polygon",
                 "MultiPolygon",
                 "GeometryCollection"
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Returns False for an empty path, a missing file, a zero-length file or an I/O error. Unlike
    ''' CheckImportFile, it treats a limit of 0 or less as rejecting everything rather than as no
    ''' limit.
    ''' </summary>
    Public Function IsFileSizeAllowed(filePath As String, maxSizeKb As Long) As Boolean
        If String.IsNullOrWhiteSpace(filePath) Then
            Return False
        End If

        If maxSizeKb <= 0 Then
            Return False
        End If

        If Not File.Exists(filePath) Then
            Return False
        End If

        Try
            Dim fi As New FileInfo(filePath)

            ' The limit is inclusive: with maxSizeKb 4096, a file of exactly 4194304 bytes is
            ' allowed.
            Return (fi.Length > 0 AndAlso fi.Length <= maxSizeKb * 1024)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A return of 0 means this kind has no size limit inside CheckImportFile.
    ''' </summary>
    Private Function GetMaxFileSizeKb(fileKind As E_IMPORT_FILE_KIND) As Long
        Select Case fileKind
            Case E_IMPORT_FILE_KIND.GPX
                Return GPX_MAX_FILE_KB

            Case E_IMPORT_FILE_KIND.NMEA
                Return NMEA_MAX_FILE_KB

            Case E_IMPORT_FILE_KIND.JSON
                Return JSON_MAX_FILE_KB

            Case E_IMPORT_FILE_KIND.GEOJSON
                Return JSON_MAX_FILE_KB

            Case Else
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' Expects ext already lowercased with its leading dot, as CheckImportFile prepares it.
    ''' </summary>
    Private Function IsAllowedExtension(ext As String,
                                        fileKind As E_IMPORT_FILE_KIND) As Boolean
        Select Case fileKind
            Case E_IMPORT_FILE_KIND.GPX
                Return (ext = ".gpx")

            Case E_IMPORT_FILE_KIND.NMEA
                Return (ext = ".nmea" OrElse ext = ".log" OrElse ext = ".txt")

            Case E_IMPORT_FILE_KIND.JSON
                Return (ext = ".json")

            Case E_IMPORT_FILE_KIND.GEOJSON
                ' ".json" is accepted for both JSON and GEOJSON, so the chosen kind, not the
                ' extension, decides which content check runs.
                Return (ext = ".geojson" OrElse ext = ".json")

            Case E_IMPORT_FILE_KIND.PNG
                Return (ext = ".png")

            Case E_IMPORT_FILE_KIND.BITMAP
                Return (ext = ".bmp" OrElse
                        ext = ".png" OrElse
                        ext = ".jpg" OrElse
                        ext = ".jpeg" OrElse
                        ext = ".gif" OrElse
                        ext = ".tif" OrElse
                        ext = ".tiff" OrElse
                        ext = ".ico")

            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Selects the kinds that get the binary-content test in CheckImportFile.
    ''' </summary>
    Private Function IsTextFileKind(fileKind As E_IMPORT_FILE_KIND) As Boolean
        Select Case fileKind
            Case E_IMPORT_FILE_KIND.GPX,
                 E_IMPORT_FILE_KIND.NMEA,
                 E_IMPORT_FILE_KIND.JSON,
                 E_IMPORT_FILE_KIND.GEOJSON
                Return True

            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Opens with FileShare.ReadWrite so a file another process is writing can still be read.
    ''' Exceptions propagate to the caller's Catch.
    ''' </summary>
    Private Function ReadHeadBytes(filePath As String, maxBytes As Integer) As Byte()
        Dim fs As FileStream = Nothing
        Dim len As Integer = 0
        Dim buf() As Byte = Nothing
        Dim readed As Integer = 0

        fs = New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        ' The cap is the smaller of the request and the file length, so a 100-byte file with a
        ' request of 4096 yields at most 100 bytes.
        len = CInt(Math.Min(maxBytes, fs.Length))

        If len <= 0 Then
            fs.Dispose()

            Return {}
        End If

        ReDim buf(len - 1)
        ' A single Read may return fewer bytes than asked for, and no further reads are attempted.
        readed = fs.Read(buf, 0, len)

        fs.Dispose()

        ' Trims the buffer to the bytes actually read. If Read returned 0, ReDim to -1 leaves an
        ' empty array.
        If readed < len Then
            ReDim Preserve buf(readed - 1)
        End If

        Return buf
    End Function

    ''' <summary>
    ''' The reader detects encoding from a byte-order mark when one is present and otherwise decodes
    ''' as UTF-8.
    ''' </summary>
    Private Function ReadAllTextAuto(filePath As String) As String
        Dim fs As FileStream = Nothing

        fs = New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        Dim sr As New StreamReader(fs, Encoding.UTF8, True)
        Dim text As String = sr.ReadToEnd()

        sr.Dispose()
        fs.Dispose()

        Return text
    End Function

    ''' <summary>
    ''' Compares the leading bytes against fixed signatures and returns the label of the first
    ''' match, or "" when none match. Each test checks the length first, so a short or empty buffer
    ''' is safe.
    ''' </summary>
    Private Function DetectArchiveName(head() As Byte) As String
        If head Is Nothing Then
            Return ""
        End If

        If head.Length >= 4 Then
            If head(0) = &H50 AndAlso
               head(1) = &H4B AndAlso
               head(2) = &H3 AndAlso
               head(3) = &H4 Then
                Return "ZIP"
            End If

            If head(0) = &H50 AndAlso
               head(1) = &H4B AndAlso
               head(2) = &H5 AndAlso
               head(3) = &H6 Then
                Return "ZIP"
            End If

            If head(0) = &H50 AndAlso
               head(1) = &H4B AndAlso
               head(2) = &H7 AndAlso
               head(3) = &H8 Then
                Return "ZIP"
            End If
        End If

        If head.Length >= 2 AndAlso
           head(0) = &H1F AndAlso
           head(1) = &H8B Then
            Return "GZIP"
        End If

        If head.Length >= 6 AndAlso
           head(0) = &H37 AndAlso
           head(1) = &H7A AndAlso
           head(2) = &HBC AndAlso
           head(3) = &HAF AndAlso
           head(4) = &H27 AndAlso
           head(5) = &H1C Then
            Return "7Z"
        End If

        If head.Length >= 7 AndAlso
           head(0) = &H52 AndAlso
           head(1) = &H61 AndAlso
           head(2) = &H72 AndAlso
           head(3) = &H21 AndAlso
           head(4) = &H1A AndAlso
           head(5) = &H7 Then
            ' The sixth-byte signature alone is not enough: the seventh byte must also be 0 or 1.
            If head(6) = 0 OrElse head(6) = 1 Then
                Return "RAR"
            End If
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Needs at least eight bytes and compares each against a fixed value, returning False at the
    ''' first mismatch.
    ''' </summary>
    Private Function HasPngSignature(head() As Byte) As Boolean
        If head Is Nothing Then
            Return False
        End If

        If head.Length < 8 Then
            Return False
        End If

        If head(0) <> &H89 Then
            Return False
        End If

        If head(1) <> &H50 Then
            Return False
        End If

        If head(2) <> &H4E Then
            Return False
        End If

        If head(3) <> &H47 Then
            Return False
        End If

        If head(4) <> &HD Then
            Return False
        End If

        If head(5) <> &HA Then
            Return False
        End If

        If head(6) <> &H1A Then
            Return False
        End If

        If head(7) <> &HA Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Recognizes a fixed set of leading byte sequences of three, two or four bytes. A match makes
    ''' IsProbablyBinary treat the file as text.
    ''' </summary>
    Private Function HasTextBom(head() As Byte) As Boolean
        If head Is Nothing Then
            Return False
        End If

        If head.Length >= 3 AndAlso
           head(0) = &HEF AndAlso
           head(1) = &HBB AndAlso
           head(2) = &HBF Then
            Return True
        End If

        If head.Length >= 2 Then
            If head(0) = &HFF AndAlso
               head(1) = &HFE Then
                Return True
            End If

            If head(0) = &HFE AndAlso
               head(1) = &HFF Then
                Return True
            End If
        End If

        If head.Length >= 4 Then
            If head(0) = &HFF AndAlso
               head(1) = &HFE AndAlso
               head(2) = &H0 AndAlso
               head(3) = &H0 Then
                Return True
            End If

            If head(0) = &H0 AndAlso
               head(1) = &H0 AndAlso
               head(2) = &HFE AndAlso
               head(3) = &HFF Then
                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' A heuristic over at most the first 512 bytes. Any zero byte means binary, and so does a
    ''' share of control characters of 30 percent or more. Tab, line feed and carriage return do not
    ''' count as control characters.
    ''' </summary>
    Private Function IsProbablyBinary(head() As Byte) As Boolean
        Dim idx As Integer = 0
        Dim sampleSize As Integer = 0
        Dim controlCount As Integer = 0

        If head Is Nothing Then
            Return False
        End If

        If head.Length = 0 Then
            Return False
        End If

        ' This comes first, so a file opening with a recognized mark is never flagged, even when
        ' zero bytes follow.
        If HasTextBom(head) Then
            Return False
        End If

        sampleSize = Math.Min(head.Length, 512)

        For idx = 0 To sampleSize - 1
            If head(idx) = &H0 Then
                Return True
            End If

            If head(idx) < &H20 AndAlso
               head(idx) <> 9 AndAlso
               head(idx) <> 10 AndAlso
               head(idx) <> 13 Then
                controlCount += 1
            End If
        Next

        ' With a 512-byte sample, 154 control bytes give about 0.3008 and flag the file, while 153
        ' give about 0.2988 and pass.
        If sampleSize > 0 AndAlso CDbl(controlCount) / CDbl(sampleSize) >= 0.3 Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' OkCheck and FailCheck are the only builders of results here, setting both fields together so
    ''' that IsOk and ErrorCode agree.
    ''' </summary>
    Private Function OkCheck() As T_FILE_CHECK_RESULT
        Dim res As T_FILE_CHECK_RESULT

        res.IsOk = True
        res.ErrorCode = E_FILE_CHECK_ERROR.OK

        Return res
    End Function

    Private Function FailCheck(err As E_FILE_CHECK_ERROR) As T_FILE_CHECK_RESULT
        Dim res As T_FILE_CHECK_RESULT

        res.IsOk = False
        res.ErrorCode = err

        Return res
    End Function

End Module
