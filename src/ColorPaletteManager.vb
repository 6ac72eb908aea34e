' Holds the working route-marker color palette and a rotating counter that hands out its colors
' one after another. InitializeColorManager restores the built-in palette and resets the counter,
' then optionally loads a palette JSON file; OpenAndLoadPaletteJson uses the same loader through
' LoadPaletteFromJson. Loading normalises the path and runs the shared import-file check. It then
' parses the document and validates FileType, Version, Name and Colors in that order, stopping at
' the first error. A failed load reports the error and falls back to the default palette; a
' successful one replaces the palette, and duplicate colors only raise a warning.
Option Explicit On
Option Strict On

Imports System.IO
Imports System.Text.Json
Imports System.Text.Json.Serialization

Public Module ColorPaletteManager

    Private Const JSON_VERSION_PALETTE As Integer = 1
    Private Const FILETYPE_PALETTE As String = "TurboGPX.Palette"
    Private Const PALETTE_NAME_MAX As Integer = 64

    ''' <summary>
    ''' Position of the next color from GetColor; it is reduced modulo the palette length only when
    ''' read, so it can grow far past the palette size.
    ''' </summary>
    Private colorCounter As Integer = 0
    ''' <summary>
    ''' Built-in fallback palette of ten opaque colors; it is only cloned, never assigned directly,
    ''' so the working palette never shares its array.
    ''' </summary>
    Private ReadOnly DefaultRouteMarkerPalette As Color() = New Color() _
{
    Color.FromArgb(255, 255, 0, 0),
    Color.FromArgb(255, 0, 128, 0),
    Color.FromArgb(255, 255, 0, 255),
    Color.FromArgb(255, 0, 0, 255),
    Color.FromArgb(255, 128, 0, 128),
    Color.FromArgb(255, 255, 255, 0),
    Color.FromArgb(255, 255, 69, 0),
    Color.FromArgb(255, 0, 255, 255),
    Color.FromArgb(255, 128, 0, 0),
    Color.FromArgb(255, 0, 255, 0)
}
    Private RouteMarkerPalette As Color() = DirectCast(DefaultRouteMarkerPalette.Clone(), Color())
    Public Function InitializeColorManager(paletteJsonPath As String) As Boolean
        ResetPaletteToDefault()
        ResetColor()

        ' A blank path is not an error: the default palette stays and True is returned.
        If String.IsNullOrWhiteSpace(paletteJsonPath) Then Return True
        Return LoadPaletteFromJson(paletteJsonPath)
    End Function
    Public Sub ResetPaletteToDefault()
        RouteMarkerPalette = DirectCast(DefaultRouteMarkerPalette.Clone(), Color())
    End Sub
    Public Sub ResetColor()
        colorCounter = 0
    End Sub
    Public Function GetColor() As Color
        ' An empty palette yields black without advancing the counter.
        If GetPaletteCount() <= 0 Then Return Color.Black
        Dim c As Color = GetPaletteColor(colorCounter, 255)
        ' Wrapping before the increment avoids an OverflowException from Integer.MaxValue + 1
        ' under VB's checked arithmetic; with ten colors the indexes simply cycle 0..9.
        If colorCounter >= Integer.MaxValue Then
            colorCounter = 0
        Else
            colorCounter += 1
        End If
        DebOut($"[COL][GET][{c}][{ColorTranslator.ToHtml(c)}][{c.Name}]", CM.LVL_DEBUG)

        Return c
    End Function

    Public Function GetPaletteColor(index As Integer, Optional alpha As Integer = 255) As Color
        If RouteMarkerPalette Is Nothing OrElse RouteMarkerPalette.Length <= 0 Then
            Return Color.FromArgb(255, Color.Red)
        End If

        ' Alpha is clamped to 0..255 because Color.FromArgb throws ArgumentException outside that
        ' range.
        If alpha < 0 Then alpha = 0
        If alpha > 255 Then alpha = 255

        ' Widening to Long before Math.Abs avoids the OverflowException it raises for
        ' Integer.MinValue; with ten colors, index -3 and index 23 both give entry 3.
        Dim idx As Integer = CInt(Math.Abs(CLng(index)) Mod RouteMarkerPalette.Length)
        Dim baseColor As Color = RouteMarkerPalette(idx)
        Return Color.FromArgb(alpha, baseColor)
    End Function

    Public Function GetPaletteCount() As Integer
        If RouteMarkerPalette Is Nothing Then Return 0
        Return RouteMarkerPalette.Length
    End Function

    Public Function LoadPaletteFromJson(jsonPath As String) As Boolean
        Dim palette As Color() = Nothing
        Dim errText As String = ""
        Dim warnText As String = ""
        Dim logPath As String = ""

        ' On any failure the previously loaded palette is discarded and the defaults return, so
        ' the palette is never left half-loaded.
        If Not TryLoadPaletteFromJsonCore(jsonPath, palette, errText, warnText, logPath) Then
            If errText <> "" Then ErrMsg(errText, "")
            ResetPaletteToDefault()
            Return False
        End If

        ' Warnings are shown but do not block the load.
        If warnText <> "" Then ErrMsg(warnText, "")
        RouteMarkerPalette = palette
        DebOut($"[COL][PLT][LOD][OK][FILE:{logPath}][CNT:{RouteMarkerPalette.Length}]", CM.LVL_DEBUG)

        Return True
    End Function

    Private Function TryLoadPaletteFromJsonCore(
        jsonPath As String,
        ByRef palette As Color(),
        ByRef errText As String,
        ByRef warnText As String,
        ByRef logPath As String
    ) As Boolean

        palette = Nothing
        errText = ""
        warnText = ""
        logPath = ""

        If String.IsNullOrWhiteSpace(jsonPath) Then
            errText = "Palette JSON path is empty"
            Return False
        End If

        ' Surrounding spaces and then double quotes are stripped, so a pasted quoted path works,
        ' and environment variables such as %APPDATA% are expanded before the rooted check so they
        ' can supply the root.
        Dim fullPath As String = jsonPath.Trim().Trim(""""c)
        fullPath = Environment.ExpandEnvironmentVariables(fullPath)
        logPath = fullPath

        ' Relative paths are rejected rather than resolved against the current directory.
        If Not Path.IsPathRooted(fullPath) Then
            errText = "Palette JSON must be specified with a full path" & vbCrLf & fullPath
            Return False
        End If

        If Not File.Exists(fullPath) Then
            errText = "Palette JSON file not found" & vbCrLf & fullPath
            Return False
        End If

        ' Shared import-file check for the JSON kind; its error code is turned into the
        ' user-facing message.
        Dim checkResult As FileCheckModule.T_FILE_CHECK_RESULT = FileCheckModule.CheckImportFile(fullPath, FileCheckModule.E_IMPORT_FILE_KIND.JSON)
        If Not checkResult.IsOk Then
            errText = FileCheckModule.GetFileCheckMessage(checkResult.ErrorCode, FileCheckModule.E_IMPORT_FILE_KIND.JSON) & vbCrLf & fullPath
            Return False
        End If

        Try
            ' The whole file is read as UTF-8; read or parse failures such as IOException or
            ' JsonException end up in the Catch below.
            Dim text As String = File.ReadAllText(fullPath, System.Text.Encoding.UTF8)
            Using doc As JsonDocument = JsonDocument.Parse(text)
                Dim rootMap As Dictionary(Of String, JsonElement) = Nothing
                Dim fileTypeText As String = ""
                Dim versionValue As Integer = 0
                Dim nameText As String = ""
                Dim colors As List(Of Color) = Nothing

                ' Each step stops the load at its first error, leaving errText set and palette
                ' Nothing.
                If Not BuildPaletteRootMap(doc.RootElement, rootMap, errText, fullPath) Then Return False
                If Not ValidatePaletteHeader(rootMap, fullPath, fileTypeText, versionValue, errText) Then Return False
                If Not ValidatePaletteName(rootMap, fullPath, nameText, errText) Then Return False
                If Not ValidatePaletteColors(rootMap, fullPath, colors, errText) Then Return False

                BuildPaletteWarnings(fullPath, nameText, colors, warnText)

                ' Colors keep their file order, which is the order GetColor hands them out.
                palette = colors.ToArray()
                Return True
            End Using
        Catch ex As Exception
            errText = "Failed to deserialize palette JSON" & vbCrLf &
                      "File: " & fullPath & vbCrLf &
                      ex.Message
            DebOut($"[COL][PLT][LOD][ERR][FILE:{fullPath}][MSG:{ex.Message}]", CM.LVL_DEBUG)
            Return False
        End Try
    End Function

    Private Function BuildPaletteRootMap(
        root As JsonElement,
        ByRef rootMap As Dictionary(Of String, JsonElement),
        ByRef errText As String,
        jsonPath As String
    ) As Boolean

        rootMap = Nothing

        If root.ValueKind <> JsonValueKind.Object Then
            errText = "Failed to deserialize palette JSON" & vbCrLf &
                      "File: " & jsonPath
            Return False
        End If

        ' Property names are matched case-insensitively, so "filetype" satisfies the FileType
        ' check; if a name repeats, the last value wins.
        Dim map As New Dictionary(Of String, JsonElement)(StringComparer.OrdinalIgnoreCase)
        For Each prop As JsonProperty In root.EnumerateObject()
            map(prop.Name) = prop.Value
        Next
        rootMap = map
        Return True
    End Function

    Private Function ValidatePaletteHeader(
        rootMap As Dictionary(Of String, JsonElement),
        jsonPath As String,
        ByRef fileTypeText As String,
        ByRef versionValue As Integer,
        ByRef errText As String
    ) As Boolean

        fileTypeText = ""
        versionValue = 0

        If Not rootMap.ContainsKey("FileType") Then
            errText = "FileType is missing in palette JSON" & vbCrLf &
                      "File: " & jsonPath
            Return False
        End If

        Dim fileTypeEl As JsonElement = rootMap("FileType")
        If fileTypeEl.ValueKind = JsonValueKind.Null Then
            errText = "FileType is null in palette JSON" & vbCrLf &
                      "File: " & jsonPath
            Return False
        End If
        If fileTypeEl.ValueKind <> JsonValueKind.String Then
            errText = "Invalid FileType in palette JSON" & vbCrLf &
                      "File: " & jsonPath & vbCrLf &
                      "Expected: " & FILETYPE_PALETTE & vbCrLf &
                      "Actual: " & fileTypeEl.ToString()
            Return False
        End If

        fileTypeText = fileTypeEl.GetString()
        If fileTypeText Is Nothing Then
            errText = "FileType is null in palette JSON" & vbCrLf &
                      "File: " & jsonPath
            Return False
        End If
        ' Unlike the property name, the FileType value must match exactly, case included.
        If Not String.Equals(fileTypeText, FILETYPE_PALETTE, StringComparison.Ordinal) Then
            errText = "Invalid FileType in palette JSON" & vbCrLf &
                      "File: " & jsonPath & vbCrLf &
                      "Expected: " & FILETYPE_PALETTE & vbCrLf &
                      "Actual: " & fileTypeText
            Return False
        End If

        If Not rootMap.ContainsKey("Version") Then
            errText = "Version is missing in palette JSON" & vbCrLf &
                      "File: " & jsonPath
            Return False
        End If

        Dim versionEl As JsonElement = rootMap("Version")
        If versionEl.ValueKind = JsonValueKind.Null Then
            errText = "Version is null in palette JSON" & vbCrLf &
                      "File: " & jsonPath
            Return False
        End If
        If versionEl.ValueKind <> JsonValueKind.Number Then
            errText = "Version is invalid in palette JSON" & vbCrLf &
                      "File: " & jsonPath & vbCrLf &
                      "Actual: " & versionEl.ToString()
            Return False
        End If
        ' TryGetInt32 rejects non-integer and out-of-range numbers, e.g. 1.5 or 1e10, before the
        ' exact version comparison.
        If Not versionEl.TryGetInt32(versionValue) Then
            errText = "Version is invalid in palette JSON" & vbCrLf &
                      "File: " & jsonPath & vbCrLf &
                      "Actual: " & versionEl.ToString()
            Return False
        End If
        If versionValue <> JSON_VERSION_PALETTE Then
            errText = "Palette JSON version mismatch" & vbCrLf &
                      "File: " & jsonPath & vbCrLf &
                      "Expected: " & JSON_VERSION_PALETTE & vbCrLf &
                      "Actual: " & versionValue
            Return False
        End If

        Return True
    End Function

    Private Function ValidatePaletteName(
        rootMap As Dictionary(Of String, JsonElement),
        jsonPath As String,
        ByRef nameText As String,
        ByRef errText As String
    ) As Boolean

        nameText = ""

        If Not rootMap.ContainsKey("Name") Then
            errText = "Name is missing in palette JSON" & vbCrLf &
                      "File: " & jsonPath
            Return False
        End If

        Dim nameEl As JsonElement = rootMap("Name")
        If nameEl.ValueKind = JsonValueKind.Null Then
            errText = "Name is null in palette JSON" & vbCrLf &
                      "File: " & jsonPath
            Return False
        End If
        If nameEl.ValueKind <> JsonValueKind.String Then
            errText = "Name is invalid in palette JSON" & vbCrLf &
                      "File: " & jsonPath
            Return False
        End If

        nameText = nameEl.GetString()
        If nameText Is Nothing Then
            errText = "Name is null in palette JSON" & vbCrLf &
                      "File: " & jsonPath
            Return False
        End If
        ' An empty name is accepted; only the upper bound, counted in UTF-16 characters, is
        ' enforced.
        If nameText.Length > PALETTE_NAME_MAX Then
            errText = "Name is too long in palette JSON" & vbCrLf &
                      "File: " & jsonPath & vbCrLf &
                      "Max length: " & PALETTE_NAME_MAX & vbCrLf &
                      "Actual length: " & nameText.Length
            Return False
        End If

        Return True
    End Function

    Private Function ValidatePaletteColors(
        rootMap As Dictionary(Of String, JsonElement),
        jsonPath As String,
        ByRef colors As List(Of Color),
        ByRef errText As String
    ) As Boolean

        colors = New List(Of Color)

        If Not rootMap.ContainsKey("Colors") Then
            errText = "Colors is missing in palette JSON" & vbCrLf &
                      "File: " & jsonPath
            Return False
        End If

        Dim colorsEl As JsonElement = rootMap("Colors")
        If colorsEl.ValueKind = JsonValueKind.Null Then
            errText = "Colors is null in palette JSON" & vbCrLf &
                      "File: " & jsonPath
            Return False
        End If
        If colorsEl.ValueKind <> JsonValueKind.Array Then
            errText = "Colors is invalid in palette JSON" & vbCrLf &
                      "File: " & jsonPath
            Return False
        End If
        ' An empty array is rejected, so after a successful load the palette has at least one
        ' color and GetColor's empty case is not reached.
        If colorsEl.GetArrayLength() <= 0 Then
            errText = "Colors is empty in palette JSON" & vbCrLf &
                      "File: " & jsonPath
            Return False
        End If

        ' Zero-based position reported for the first bad item; items after it are not examined.
        Dim index As Integer = 0
        For Each colorEl As JsonElement In colorsEl.EnumerateArray()
            Dim colorValue As Color = Color.Empty
            If Not ValidatePaletteColorItem(colorEl, jsonPath, index, colorValue, errText) Then Return False
            colors.Add(colorValue)
            index += 1
        Next

        Return True
    End Function

    Private Function ValidatePaletteColorItem(
        colorEl As JsonElement,
        jsonPath As String,
        colorIndex As Integer,
        ByRef colorValue As Color,
        ByRef errText As String
    ) As Boolean

        colorValue = Color.Empty

        ' Null, non-string, empty and unparsable items each get their own message.
        If colorEl.ValueKind = JsonValueKind.Null Then
            errText = "A color item is null in palette JSON" & vbCrLf &
                      "File: " & jsonPath & vbCrLf &
                      "Index: " & colorIndex
            Return False
        End If
        If colorEl.ValueKind <> JsonValueKind.String Then
            errText = "A color item is invalid in palette JSON" & vbCrLf &
                      "File: " & jsonPath & vbCrLf &
                      "Index: " & colorIndex & vbCrLf &
                      "Value: " & colorEl.ToString()
            Return False
        End If

        Dim colorText As String = colorEl.GetString()
        If colorText Is Nothing Then
            errText = "A color item is null in palette JSON" & vbCrLf &
                      "File: " & jsonPath & vbCrLf &
                      "Index: " & colorIndex
            Return False
        End If
        If colorText.Length <= 0 Then
            errText = "A color item is empty in palette JSON" & vbCrLf &
                      "File: " & jsonPath & vbCrLf &
                      "Index: " & colorIndex
            Return False
        End If
        If Not TryParsePaletteColor(colorText, colorValue) Then
            errText = "Invalid color value in palette JSON" & vbCrLf &
                      "File: " & jsonPath & vbCrLf &
                      "Index: " & colorIndex & vbCrLf &
                      "Value: " & colorText
            Return False
        End If

        Return True
    End Function
    Private Sub BuildPaletteWarnings(
        jsonPath As String,
        nameText As String,
        colors As List(Of Color),
        ByRef warnText As String
    )
        warnText = ""

        Dim messages As New List(Of String)

        ' Duplicates are only a warning; the list has already passed validation at this point.
        If HasDuplicateColors(colors) Then
            messages.Add("Duplicate colors were found in palette JSON" & vbCrLf &
                         "File: " & jsonPath & vbCrLf &
                         "Name: " & nameText)
        End If

        If messages.Count > 0 Then
            ' Messages are joined with a blank line between them.
            warnText = String.Join(vbCrLf & vbCrLf, messages)
        End If
    End Sub
    Private Function HasDuplicateColors(colors As List(Of Color)) As Boolean
        If colors Is Nothing Then Return False
        If colors.Count <= 1 Then Return False

        Dim seen As New HashSet(Of Integer)

        For Each c As Color In colors
            ' Colors are compared by ARGB value, so "#FF0000" and "ff0000" count as the same;
            ' parsed colors are all opaque, so only RGB decides.
            If Not seen.Add(c.ToArgb()) Then
                Return True
            End If
        Next

        Return False
    End Function
    Private Function TryParsePaletteColor(colorText As String, ByRef result As Color) As Boolean
        result = Color.Empty

        If String.IsNullOrWhiteSpace(colorText) Then Return False

        Dim s As String = colorText.Trim()
        ' One leading '#' is optional; the rest must be six hex digits in RRGGBB order, e.g.
        ' "#1A2B3C" gives red 26, green 43, blue 60, with alpha fixed at 255.
        If s.StartsWith("#", StringComparison.Ordinal) Then
            s = s.Substring(1)
        End If

        If s.Length <> 6 Then Return False

        Dim r As Integer
        Dim g As Integer
        Dim b As Integer

        If Not Integer.TryParse(s.Substring(0, 2), System.Globalization.NumberStyles.HexNumber, System.Globalization.CultureInfo.InvariantCulture, r) Then Return False
        If Not Integer.TryParse(s.Substring(2, 2), System.Globalization.NumberStyles.HexNumber, System.Globalization.CultureInfo.InvariantCulture, g) Then Return False
        If Not Integer.TryParse(s.Substring(4, 2), System.Globalization.NumberStyles.HexNumber, System.Globalization.CultureInfo.InvariantCulture, b) Then Return False

        result = Color.FromArgb(255, r, g, b)
        Return True
    End Function

    Public Function OpenAndLoadPaletteJson(
        ByRef selectedPath As String,
        initialDirectory As String
    ) As Boolean

        selectedPath = ""

        If Not PathSelectModule.SelectPath(
            PathSelectModule.E_DIALOG_TYPE.OPEN_FILE,
            selectedPath,
            initialDirectory,
            "Open Palette JSON",
            "JSON files (*.json)|*.json"
        ) Then
            Return False
        End If

        ' A dialog that reports success with no path is treated as cancelled.
        If selectedPath = "" Then Return False

        ' selectedPath is handed back to the caller even when loading the chosen file fails.
        Return LoadPaletteFromJson(selectedPath)
    End Function

    Private Class PaletteFile
        <JsonPropertyName("FileType")>
        Public Property FileType As String

        <JsonPropertyName("Version")>
        Public Property Version As Integer

        <JsonPropertyName("Name")>
        Public Property Name As String

        <JsonPropertyName("Colors")>
        Public Property Colors As List(Of String)
    End Class

End Module
