' Loads color rules from JSON files and checks them strictly, either from a delimited list of
' paths or from one file picked in a dialog. Both entry points run CheckImportFile, then
' TryLoadColorRuleFromJsonCore, then NormalizeRule, and report problems through ErrMsg. The core
' parses the file into a JsonDocument and builds a case-insensitive key map. It then runs the
' header, name, target column, bins and fallback validators in that fixed order; each stops at its
' first error and writes errText. The fallback check needs the bin count from the bins step, so
' that order must be kept; warnings are built only after every check has passed.
Option Strict Off
Option Explicit On
Imports System.IO
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Serialization

Public Module ColorRuleJsonIO

    ''' <summary>
    ''' The file's Version must equal this value exactly, so both older and newer numbers reject the
    ''' file.
    ''' </summary>
    Private Const JSON_VERSION_RULE As Integer = 1  'カラー設定ファイルの現在のJSONバージョン
    Public Const FILETYPE_COLORRULE As String = "TurboGPX.ColorRule"    'カラールール設定ファイルの識別子
    ''' <summary>
    ''' Caps the bins kept per rule. A rule with more bins is not rejected: only the first
    ''' COLOR_RULE_MAX are validated and kept, and a warning is issued.
    ''' </summary>
    Public Const COLOR_RULE_MAX As Integer = 32 'カラールール設定ファイルに含めることができる最大数
    ''' <summary>
    ''' Counted in UTF-16 characters. A longer Name rejects the whole file rather than being cut
    ''' short.
    ''' </summary>
    Public Const COLOR_RULE_NAME_MAX As Integer = 64    'カラールール名の最大数

    ''' <summary>
    ''' The loaders here fill this by hand from checked values; the JsonPropertyName attributes only
    ''' set the names used if System.Text.Json serializes it.
    ''' </summary>
    Public Class ColorRule
        <JsonPropertyName("FileType")>
        Public Property FileType As String

        <JsonPropertyName("Version")>
        Public Property Version As Integer

        <JsonPropertyName("Name")>
        Public Property Name As String

        <JsonPropertyName("TargetColumn")>
        Public Property TargetColumn As String

        <JsonPropertyName("Bins")>
        Public Property Bins As List(Of ColorBin)

        ''' <summary>
        ''' Zero-based index into Bins. It is 0 when the JSON omits it, and a loaded rule always has
        ''' it within 0 to Bins.Count - 1.
        ''' </summary>
        <JsonPropertyName("FallbackIndex")>
        Public Property FallbackIndex As Integer
    End Class

    ''' <summary>
    ''' The overlap check in HasOverlappingBins treats both Min and Max as inclusive bounds, and a
    ''' loaded bin always has finite values with Min &lt;= Max.
    ''' </summary>
    Public Class ColorBin
        <JsonPropertyName("Min")>
        Public Property Min As Double

        <JsonPropertyName("Max")>
        Public Property [Max] As Double
    End Class

    ''' <summary>
    ''' Returns one rule per accepted file, in list order. Entries that are bad or repeated are
    ''' skipped, and the rest still load; input that is null or blank gives an empty list.
    ''' </summary>
    Public Function LoadColorRulesFromFiles(ByVal fileList As String) As List(Of ColorRule)
        Dim rules As New List(Of ColorRule)

        If String.IsNullOrWhiteSpace(fileList) Then
            Return rules
        End If

        Dim seenPathSet As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' Paths cannot contain any of these characters. For example, "C:\a.json; \"D:\b.json\""
        ' splits into two entries, but a path with a comma in it is cut in two.
        Dim separators() As Char = {ControlChars.Cr, ControlChars.Lf, ";"c, ","c, ControlChars.Tab, "|"c}
        Dim paths() As String = fileList.Split(separators, StringSplitOptions.RemoveEmptyEntries)

        For Each pathText As String In paths
            ' Whitespace is trimmed first and then double quotes, so a quoted path surrounded by
            ' spaces comes out bare.
            Dim filePath As String = pathText.Trim().Trim(""""c)

            If filePath.Length = 0 Then
                Continue For
            End If

            filePath = Environment.ExpandEnvironmentVariables(filePath)

            ' Relative paths and missing files are skipped without any message.
            If Not Path.IsPathRooted(filePath) Then
                Continue For
            End If

            If Not File.Exists(filePath) Then
                Continue For
            End If

            ' Entries are compared as text, ignoring case, after expansion. C:\A.json and
            ' c:\a.json count as one, but C:\x\..\a.json does not match C:\a.json. The path is
            ' recorded before the file checks, so a later duplicate of a failing path is not tried
            ' again.
            If Not seenPathSet.Add(filePath) Then
                Continue For
            End If

            Dim rule As ColorRule = Nothing
            Dim errText As String = ""
            Dim warnText As String = ""
            Dim fileCheckResult As T_FILE_CHECK_RESULT

            ' This check runs before any parsing. On failure the message comes from
            ' GetFileCheckMessage and only this file is skipped.
            fileCheckResult = CheckImportFile(filePath, E_IMPORT_FILE_KIND.JSON)

            If Not fileCheckResult.IsOk Then
                ErrMsg(GetFileCheckMessage(fileCheckResult.ErrorCode, E_IMPORT_FILE_KIND.JSON), "")

                Continue For
            End If

            If Not TryLoadColorRuleFromJsonCore(filePath, rule, errText, warnText) Then
                If errText <> "" Then
                    ErrMsg(errText, "")
                End If

                Continue For
            End If

            ' Warnings do not block loading. The rule is still added after the message is shown.
            If warnText <> "" Then
                ErrMsg(warnText, "")
            End If

            NormalizeRule(rule)
            ' デバッグ時の出力
            Dim binsCount As Integer = 0
            If rule.Bins IsNot Nothing Then
                binsCount = rule.Bins.Count
            End If
            DebOut($"[COL][JSN][LOD][FILE:{filePath}][NAME:{rule.Name}][COL:{rule.TargetColumn}][BINS:{binsCount}][FB:{rule.FallbackIndex}]", CM.LVL_DEBUG)

            rules.Add(rule)
        Next

        DebOut($"[COL][JSN][LOA][DON][CNT:{rules.Count}]", CM.LVL_DEBUG)

        Return rules
    End Function

    ''' <summary>
    ''' Returns True with rule set and warnText possibly filled. On False, rule is Nothing and
    ''' errText holds a message naming the file. Parse and IO exceptions are caught and turned into
    ''' errText as well.
    ''' </summary>
    Private Function TryLoadColorRuleFromJsonCore(ByVal jsonPath As String, ByRef rule As ColorRule, ByRef errText As String, ByRef warnText As String) As Boolean
        rule = Nothing
        errText = ""
        warnText = ""

        ' Runs before the file is read. The message treats a failure as the file being empty or
        ' over JSON_MAX_FILE_KB.
        If Not IsFileSizeAllowed(jsonPath, JSON_MAX_FILE_KB) Then
            errText = "Color rule JSON file is empty or too large" & vbCrLf & "Maximum size: " & JSON_MAX_FILE_KB & " KB"
            Return False
        End If

        Try
            ' The JsonElements in rootMap stay usable only while doc is alive. All validation and
            ' copying into plain values must therefore finish inside this Using block.
            Using doc As JsonDocument = JsonDocument.Parse(File.ReadAllText(jsonPath, Encoding.UTF8))
                Dim rootMap As Dictionary(Of String, JsonElement) = Nothing
                Dim fileTypeText As String = ""
                Dim versionValue As Integer = 0
                Dim nameText As String = ""
                Dim targetColumnText As String = ""
                Dim validatedBins As List(Of ColorBin) = Nothing
                Dim rawBinsCount As Integer = 0
                Dim usedBinsCount As Integer = 0
                Dim fallbackValue As Integer = 0

                If Not BuildRootMap(doc.RootElement, rootMap, errText, jsonPath) Then
                    Return False
                End If

                If Not ValidateColorRuleHeader(rootMap, jsonPath, fileTypeText, versionValue, errText) Then
                    Return False
                End If

                If Not ValidateColorRuleName(rootMap, jsonPath, nameText, errText) Then
                    Return False
                End If

                If Not ValidateColorRuleTargetColumn(rootMap, jsonPath, targetColumnText, errText) Then
                    Return False
                End If

                ' usedBinsCount is the array length capped at COLOR_RULE_MAX. The fallback check
                ' below depends on it, so this step must come first.
                If Not ValidateColorRuleBins(rootMap, jsonPath, validatedBins, rawBinsCount, usedBinsCount, errText) Then
                    Return False
                End If

                If Not ValidateColorRuleFallbackIndex(rootMap, jsonPath, usedBinsCount, fallbackValue, errText) Then
                    Return False
                End If

                ' Reached only when every check has passed, so a rejected file reports only its
                ' error and no warnings.
                BuildColorRuleWarnings(jsonPath, nameText, validatedBins, rawBinsCount, warnText)

                rule = New ColorRule With {
                    .FileType = fileTypeText,
                    .Version = versionValue,
                    .Name = nameText,
                    .TargetColumn = targetColumnText,
                    .Bins = validatedBins,
                    .FallbackIndex = fallbackValue
                }

                Return True
            End Using
        Catch ex As Exception
            errText = "Failed to deserialize color rule JSON" & vbCrLf &
                      "File: " & jsonPath & vbCrLf &
                      ex.Message
            DebOut($"[COL][JSN][LOD][ERR][FILE:{jsonPath}][MSG:{ex.Message}]", CM.LVL_DEBUG)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The root must be a JSON object; an array or scalar root gets the generic deserialize error.
    ''' Keys are matched ignoring case, so "fileType" finds FileType.
    ''' </summary>
    Private Function BuildRootMap(ByVal root As JsonElement, ByRef rootMap As Dictionary(Of String, JsonElement), ByRef errText As String, ByVal jsonPath As String) As Boolean
        rootMap = Nothing

        If root.ValueKind <> JsonValueKind.Object Then
            errText = "Failed to deserialize color rule JSON" & vbCrLf &
                      "File: " & jsonPath
            Return False
        End If

        Dim map As New Dictionary(Of String, JsonElement)(StringComparer.OrdinalIgnoreCase)
        For Each prop As JsonProperty In root.EnumerateObject()
            ' Assignment rather than Add means a repeated key keeps its last value without raising
            ' an error. "name" and "Name" also collapse into one entry.
            map(prop.Name) = prop.Value
        Next

        rootMap = map
        Return True
    End Function

    ''' <summary>
    ''' Each field is checked in turn: present, not null, of the right JSON kind, then of the right
    ''' value. A different message is produced at each stage.
    ''' </summary>
    Private Function ValidateColorRuleHeader(ByVal rootMap As Dictionary(Of String, JsonElement), ByVal jsonPath As String, ByRef fileTypeText As String, ByRef versionValue As Integer, ByRef errText As String) As Boolean
        fileTypeText = ""
        versionValue = 0

        If Not rootMap.ContainsKey("FileType") Then
            errText = "FileType is missing in color rule JSON" & vbCrLf &
                      "File: " & jsonPath
            Return False
        End If

        Dim fileTypeEl As JsonElement = rootMap("FileType")
        If fileTypeEl.ValueKind = JsonValueKind.Null Then
            errText = "FileType is null in color rule JSON" & vbCrLf &
                      "File: " & jsonPath
            Return False
        End If

        If fileTypeEl.ValueKind <> JsonValueKind.String Then
            errText = "Invalid FileType in color rule JSON" & vbCrLf &
                      "File: " & jsonPath & vbCrLf &
                      "Expected: " & FILETYPE_COLORRULE & vbCrLf &
                      "Actual: " & fileTypeEl.ToString()
            Return False
        End If

        fileTypeText = fileTypeEl.GetString()
        If fileTypeText Is Nothing Then
            errText = "FileType is null in color rule JSON" & vbCrLf &
                      "File: " & jsonPath
            Return False
        End If

        ' The key lookup ignores case, but the FileType value must match FILETYPE_COLORRULE
        ' exactly, including case.
        If Not String.Equals(fileTypeText, FILETYPE_COLORRULE, StringComparison.Ordinal) Then
            errText = "Invalid FileType in color rule JSON" & vbCrLf &
                      "File: " & jsonPath & vbCrLf &
                      "Expected: " & FILETYPE_COLORRULE & vbCrLf &
                      "Actual: " & fileTypeText
            Return False
        End If

        If Not rootMap.ContainsKey("Version") Then
            errText = "Version is missing in color rule JSON" & vbCrLf &
                      "File: " & jsonPath
            Return False
        End If

        Dim versionEl As JsonElement = rootMap("Version")
        If versionEl.ValueKind = JsonValueKind.Null Then
            errText = "Version is null in color rule JSON" & vbCrLf &
                      "File: " & jsonPath
            Return False
        End If

        If versionEl.ValueKind <> JsonValueKind.Number Then
            errText = "Version is invalid in color rule JSON" & vbCrLf &
                      "File: " & jsonPath & vbCrLf &
                      "Actual: " & versionEl.ToString()
            Return False
        End If

        ' A number that does not fit Int32, such as 3000000000, fails here and gets the invalid
        ' message instead of the mismatch message.
        If Not versionEl.TryGetInt32(versionValue) Then
            errText = "Version is invalid in color rule JSON" & vbCrLf &
                      "File: " & jsonPath & vbCrLf &
                      "Actual: " & versionEl.ToString()
            Return False
        End If

        If versionValue <> JSON_VERSION_RULE Then
            errText = "Color rule JSON version mismatch" & vbCrLf &
                      "File: " & jsonPath & vbCrLf &
                      "Expected: " & JSON_VERSION_RULE & vbCrLf &
                      "Actual: " & versionValue
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' An empty string is accepted as a Name; only null, non-string values and names longer than
    ''' COLOR_RULE_NAME_MAX are rejected.
    ''' </summary>
    Private Function ValidateColorRuleName(ByVal rootMap As Dictionary(Of String, JsonElement), ByVal jsonPath As String, ByRef nameText As String, ByRef errText As String) As Boolean
        nameText = ""

        If Not rootMap.ContainsKey("Name") Then
            errText = "Name is missing in color rule JSON" & vbCrLf &
                       "File: " & jsonPath
            Return False
        End If

        Dim nameEl As JsonElement = rootMap("Name")
        If nameEl.ValueKind = JsonValueKind.Null Then
            errText = "Name is null in color rule JSON" & vbCrLf &
                      "File: " & jsonPath
            Return False
        End If

        If nameEl.ValueKind <> JsonValueKind.String Then
            errText = "Name is invalid in color rule JSON" & vbCrLf &
                      "File: " & jsonPath
            Return False
        End If

        nameText = nameEl.GetString()
        If nameText Is Nothing Then
            errText = "Name is null in color rule JSON" & vbCrLf &
                      "File: " & jsonPath
            Return False
        End If

        If nameText.Length > COLOR_RULE_NAME_MAX Then
            errText = "Name is too long in color rule JSON" & vbCrLf &
                      "File: " & jsonPath & vbCrLf &
                      "Max length: " & COLOR_RULE_NAME_MAX & vbCrLf &
                      "Actual length: " & nameText.Length
            Return False
        End If

        Return True
    End Function

    Private Function ValidateColorRuleTargetColumn(ByVal rootMap As Dictionary(Of String, JsonElement), ByVal jsonPath As String, ByRef targetColumnText As String, ByRef errText As String) As Boolean
        targetColumnText = ""

        If Not rootMap.ContainsKey("TargetColumn") Then
            errText = "TargetColumn is missing in color rule JSON" & vbCrLf &
                      "File: " & jsonPath
            Return False
        End If

        Dim targetColumnEl As JsonElement = rootMap("TargetColumn")
        If targetColumnEl.ValueKind = JsonValueKind.Null Then
            errText = "TargetColumn is null in color rule JSON" & vbCrLf &
                      "File: " & jsonPath
            Return False
        End If

        If targetColumnEl.ValueKind <> JsonValueKind.String Then
            errText = "TargetColumn is invalid in color rule JSON" & vbCrLf &
                      "File: " & jsonPath
            Return False
        End If

        targetColumnText = targetColumnEl.GetString()
        If targetColumnText Is Nothing Then
            errText = "TargetColumn is null in color rule JSON" & vbCrLf &
                      "File: " & jsonPath
            Return False
        End If

        ' Whitespace-only text passes this check. It then fails in
        ' ResolveSupportedTargetColumnIndex and gets the "not supported" message.
        If targetColumnText.Length <= 0 Then
            errText = "TargetColumn is empty in color rule JSON" & vbCrLf &
                      "File: " & jsonPath
            Return False
        End If

        If ResolveSupportedTargetColumnIndex(targetColumnText) < 0 Then
            errText = "TargetColumn is not supported for color rules" & vbCrLf &
                      "File: " & jsonPath & vbCrLf &
                      "TargetColumn: " & targetColumnText
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Returns the list view column index that matches, or -1 if there is none. Columns are tried
    ''' in the array's order, and the first match wins.
    ''' </summary>
    Private Function ResolveSupportedTargetColumnIndex(ByVal targetColumnName As String) As Integer
        If String.IsNullOrWhiteSpace(targetColumnName) Then
            Return -1
        End If

        ' カラーの対象となるリストビュー列のインデックス
        Dim supportedColumnIndexes() As Integer = {LVW_ELEV, LVW_SPED, LVW_DIST, LVW_DGAP, LVW_SLOP}

        For Each columnIndex As Integer In supportedColumnIndexes
            ' Skips any index outside LVW_COL_NAMES so that a bad index cannot throw.
            If columnIndex < 0 OrElse columnIndex >= LVW_COL_NAMES.Length Then
                Continue For
            End If

            Dim columnName As String = LVW_COL_NAMES(columnIndex)
            If String.IsNullOrEmpty(columnName) Then
                Continue For
            End If

            If String.Equals(targetColumnName, columnName, StringComparison.OrdinalIgnoreCase) Then
                Return columnIndex
            End If

            ' A column name of the form X(Y) also matches plain X. parenPos > 0 requires some text
            ' before the parenthesis. The prefix is not trimmed, so for "Abc (m)" the target must
            ' be "Abc " with its trailing space.
            Dim parenPos As Integer = columnName.IndexOf("("c)
            If parenPos > 0 Then
                Dim displayName As String = columnName.Substring(0, parenPos)
                If String.Equals(targetColumnName, displayName, StringComparison.OrdinalIgnoreCase) Then
                    Return columnIndex
                End If
            End If
        Next

        Return -1
    End Function

    ''' <summary>
    ''' rawBinsCount is the full array length and is kept for the excess warning. validatedBins
    ''' holds at most COLOR_RULE_MAX checked bins.
    ''' </summary>
    Private Function ValidateColorRuleBins(ByVal rootMap As Dictionary(Of String, JsonElement), ByVal jsonPath As String, ByRef validatedBins As List(Of ColorBin), ByRef rawBinsCount As Integer, ByRef usedBinsCount As Integer, ByRef errText As String) As Boolean
        validatedBins = New List(Of ColorBin)
        rawBinsCount = 0
        usedBinsCount = 0

        If Not rootMap.ContainsKey("Bins") Then
            errText = "Bins is missing in color rule JSON" & vbCrLf &
                      "File: " & jsonPath
            Return False
        End If

        Dim binsEl As JsonElement = rootMap("Bins")
        If binsEl.ValueKind = JsonValueKind.Null Then
            errText = "Bins is null in color rule JSON" & vbCrLf &
                      "File: " & jsonPath
            Return False
        End If

        If binsEl.ValueKind <> JsonValueKind.Array Then
            errText = "Bins is invalid in color rule JSON" & vbCrLf &
                      "File: " & jsonPath
            Return False
        End If

        ' An empty array rejects the file. This guarantees at least one bin, which the fallback
        ' range check relies on.
        rawBinsCount = binsEl.GetArrayLength()
        If rawBinsCount <= 0 Then
            errText = "Bins is empty in color rule JSON" & vbCrLf &
                      "File: " & jsonPath
            Return False
        End If

        usedBinsCount = rawBinsCount
        If usedBinsCount > COLOR_RULE_MAX Then
            usedBinsCount = COLOR_RULE_MAX
        End If

        Dim i As Integer = 0
        ' Elements past the cap are never validated. For example, with 40 elements, only indexes 0
        ' to 31 are checked, so a malformed 35th element does not fail the load.
        For Each binEl As JsonElement In binsEl.EnumerateArray()
            If i >= usedBinsCount Then
                Exit For
            End If

            Dim bin As ColorBin = Nothing
            ' i matches the element's position in the JSON array, so the Index shown in errors
            ' points to the offending entry.
            If Not ValidateColorRuleBin(binEl, jsonPath, i, bin, errText) Then
                Return False
            End If

            validatedBins.Add(bin)
            i += 1
        Next

        Return True
    End Function

    Private Function ValidateColorRuleBin(ByVal binEl As JsonElement, ByVal jsonPath As String, ByVal binIndex As Integer, ByRef bin As ColorBin, ByRef errText As String) As Boolean
        bin = Nothing

        If binEl.ValueKind = JsonValueKind.Null Then
            errText = "A bin item is null in color rule JSON" & vbCrLf &
                      "File: " & jsonPath & vbCrLf &
                      "Index: " & binIndex
            Return False
        End If

        If binEl.ValueKind <> JsonValueKind.Object Then
            errText = "A bin item is invalid in color rule JSON" & vbCrLf &
                      "File: " & jsonPath & vbCrLf &
                      "Index: " & binIndex
            Return False
        End If

        ' Keys inside a bin are matched ignoring case, the last of any repeated key wins, and keys
        ' other than Min and Max are ignored.
        Dim binMap As New Dictionary(Of String, JsonElement)(StringComparer.OrdinalIgnoreCase)
        For Each prop As JsonProperty In binEl.EnumerateObject()
            binMap(prop.Name) = prop.Value
        Next

        If Not binMap.ContainsKey("Min") Then
            errText = "Bin Min is missing in color rule JSON" & vbCrLf &
                      "File: " & jsonPath & vbCrLf &
                      "Index: " & binIndex
            Return False
        End If

        If Not binMap.ContainsKey("Max") Then
            errText = "Bin Max is missing in color rule JSON" & vbCrLf &
                      "File: " & jsonPath & vbCrLf &
                      "Index: " & binIndex
            Return False
        End If

        Dim minValue As Double = 0
        Dim maxValue As Double = 0

        If Not ValidateColorRuleBinValue(binMap("Min"), "Min", jsonPath, binIndex, minValue, errText) Then
            Return False
        End If

        If Not ValidateColorRuleBinValue(binMap("Max"), "Max", jsonPath, binIndex, maxValue, errText) Then
            Return False
        End If

        ' Equal bounds are allowed, so a bin with Min 5 and Max 5 covers a single value.
        If minValue > maxValue Then
            errText = "Bin Min must be less than or equal to Max" & vbCrLf &
                      "File: " & jsonPath & vbCrLf &
                      "Index: " & binIndex & vbCrLf &
                      "Min: " & minValue.ToString(System.Globalization.CultureInfo.InvariantCulture) & vbCrLf &
                      "Max: " & maxValue.ToString(System.Globalization.CultureInfo.InvariantCulture)
            Return False
        End If

        bin = New ColorBin With {
            .Min = minValue,
            .Max = maxValue
        }

        Return True
    End Function

    ''' <summary>
    ''' Writes a finite Double into value, or returns False with a message that shows the raw JSON
    ''' text of the value.
    ''' </summary>
    Private Function ValidateColorRuleBinValue(ByVal valueEl As JsonElement, ByVal valueName As String, ByVal jsonPath As String, ByVal binIndex As Integer, ByRef value As Double, ByRef errText As String) As Boolean
        value = 0

        If valueEl.ValueKind = JsonValueKind.Null Then
            errText = "Bin " & valueName & " is null in color rule JSON" & vbCrLf &
                      "File: " & jsonPath & vbCrLf &
                      "Index: " & binIndex
            Return False
        End If

        If valueEl.ValueKind <> JsonValueKind.Number Then
            errText = "Bin " & valueName & " is invalid in color rule JSON" & vbCrLf &
                      "File: " & jsonPath & vbCrLf &
                      "Index: " & binIndex & vbCrLf &
                      "Value: " & valueEl.ToString()
            Return False
        End If

        If Not valueEl.TryGetDouble(value) Then
            errText = "Bin " & valueName & " is invalid in color rule JSON" & vbCrLf &
                      "File: " & jsonPath & vbCrLf &
                      "Index: " & binIndex & vbCrLf &
                      "Value: " & valueEl.ToString()
            Return False
        End If

        ' This rejects any non-finite result, so every stored bound is finite whatever
        ' TryGetDouble returned.
        If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then
            errText = "Bin " & valueName & " must be a finite number" & vbCrLf &
                      "File: " & jsonPath & vbCrLf &
                      "Index: " & binIndex & vbCrLf &
                      "Value: " & valueEl.ToString()
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' A missing FallbackIndex is not an error and leaves 0. That value is always valid, because
    ''' the bins step already ensured at least one bin.
    ''' </summary>
    Private Function ValidateColorRuleFallbackIndex(ByVal rootMap As Dictionary(Of String, JsonElement), ByVal jsonPath As String, ByVal usedBinsCount As Integer, ByRef fallbackValue As Integer, ByRef errText As String) As Boolean
        fallbackValue = 0

        If Not rootMap.ContainsKey("FallbackIndex") Then
            Return True
        End If

        Dim fallbackEl As JsonElement = rootMap("FallbackIndex")
        If fallbackEl.ValueKind = JsonValueKind.Null Then
            errText = "FallbackIndex is null in color rule JSON" & vbCrLf &
                      "File: " & jsonPath
            Return False
        End If

        If fallbackEl.ValueKind <> JsonValueKind.Number Then
            errText = "FallbackIndex is invalid in color rule JSON" & vbCrLf &
                      "File: " & jsonPath & vbCrLf &
                      "Actual: " & fallbackEl.ToString()
            Return False
        End If

        If Not fallbackEl.TryGetInt32(fallbackValue) Then
            errText = "FallbackIndex is invalid in color rule JSON" & vbCrLf &
                      "File: " & jsonPath & vbCrLf &
                      "Actual: " & fallbackEl.ToString()
            Return False
        End If

        ' The range uses the capped count. With 3 bins, 0 to 2 is valid and 3 is rejected. With 40
        ' raw bins only 0 to 31 is valid, even though the JSON array is longer.
        If fallbackValue < 0 OrElse fallbackValue > usedBinsCount - 1 Then
            errText = "FallbackIndex is out of range" & vbCrLf &
                      "File: " & jsonPath & vbCrLf &
                      "FallbackIndex: " & fallbackValue & vbCrLf &
                      "Valid range: 0 to " & (usedBinsCount - 1)
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Collects the problems that do not stop loading: too many bins, overlapping ranges and
    ''' unsorted ranges. Several warnings are joined into one text.
    ''' </summary>
    Private Sub BuildColorRuleWarnings(ByVal jsonPath As String, ByVal nameText As String, ByVal validatedBins As List(Of ColorBin), ByVal rawBinsCount As Integer, ByRef warnText As String)
        warnText = ""
        Dim warnings As New List(Of String)

        If rawBinsCount > COLOR_RULE_MAX Then
            warnings.Add("The number of color rule bins exceeds the limit" & vbCrLf &
                         "File: " & jsonPath & vbCrLf &
                         "Name: " & nameText & vbCrLf &
                         "Count: " & rawBinsCount & vbCrLf &
                         "Max: " & COLOR_RULE_MAX & vbCrLf &
                         "Only the first " & COLOR_RULE_MAX & " bins will be used")
        End If

        If HasOverlappingBins(validatedBins) Then
            warnings.Add("Some bin ranges overlap" & vbCrLf &
                         "File: " & jsonPath & vbCrLf &
                         "Name: " & nameText)
        End If

        If Not IsBinsSortedAscending(validatedBins) Then
            warnings.Add("Bin ranges are not sorted in ascending order" & vbCrLf &
                         "File: " & jsonPath & vbCrLf &
                         "Name: " & nameText)
        End If

        If warnings.Count > 0 Then
            ' A blank line separates the warnings, so that each one's File and Name block stays
            ' readable in one message.
            warnText = String.Join(vbCrLf & vbCrLf, warnings)
        End If
    End Sub

    ''' <summary>
    ''' Compares every pair of bins. At the cap of 32 bins this is 496 comparisons.
    ''' </summary>
    Private Function HasOverlappingBins(ByVal bins As List(Of ColorBin)) As Boolean
        If bins Is Nothing OrElse bins.Count <= 1 Then
            Return False
        End If

        For i As Integer = 0 To bins.Count - 1
            For j As Integer = i + 1 To bins.Count - 1
                Dim binA As ColorBin = bins(i)
                Dim binB As ColorBin = bins(j)

                ' Both ends are inclusive, so bins that only touch, such as 0 to 10 and 10 to 20,
                ' count as overlapping (0 <= 20 and 10 <= 10).
                If binA.Min <= binB.[Max] AndAlso binB.Min <= binA.[Max] Then
                    Return True
                End If
            Next
        Next

        Return False
    End Function

    ''' <summary>
    ''' Only Min values are compared, and equal neighbours count as sorted. For example, Mins 0, 0,
    ''' 5 are sorted, while 5, 0 are not.
    ''' </summary>
    Private Function IsBinsSortedAscending(ByVal bins As List(Of ColorBin)) As Boolean
        If bins Is Nothing OrElse bins.Count <= 1 Then
            Return True
        End If

        For i As Integer = 1 To bins.Count - 1
            If bins(i - 1).Min > bins(i).Min Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Leaves Bins non-null and at most COLOR_RULE_MAX long, and does nothing when rule is Nothing.
    ''' After a successful core load the list is already within the cap.
    ''' </summary>
    Private Sub NormalizeRule(ByVal rule As ColorRule)
        If rule Is Nothing Then
            Exit Sub
        End If

        If rule.Bins Is Nothing Then
            rule.Bins = New List(Of ColorBin)
        End If

        If rule.Bins.Count > COLOR_RULE_MAX Then
            rule.Bins.RemoveRange(COLOR_RULE_MAX, rule.Bins.Count - COLOR_RULE_MAX)
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing if the dialog is cancelled, the path is empty, the file check fails or the
    ''' load fails. selectedPath still holds the chosen path even when loading fails.
    ''' </summary>
    Public Function OpenAndLoadColorRuleJson(ByRef selectedPath As String, ByVal initialDirectory As String) As ColorRule
        selectedPath = ""

        Dim rule As ColorRule = Nothing
        Dim errText As String = ""
        Dim warnText As String = ""

        If Not SelectPath(E_FOLDER_DIALOG_KIND.COLORRULE, selectedPath, initialDirectory, "Open Color Rule JSON", "JSON files (*.json)|*.json") Then
            Return Nothing
        End If

        If selectedPath = "" Then
            Return Nothing
        End If

        Dim fileCheckResult As T_FILE_CHECK_RESULT

        fileCheckResult = CheckImportFile(selectedPath, E_IMPORT_FILE_KIND.JSON)

        If Not fileCheckResult.IsOk Then
            ErrMsg(GetFileCheckMessage(fileCheckResult.ErrorCode, E_IMPORT_FILE_KIND.JSON), "")

            Return Nothing
        End If

        ' The error, if any, has already been shown by the time Nothing is returned, so callers
        ' need not report it again.
        If Not TryLoadColorRuleFromJsonCore(selectedPath, rule, errText, warnText) Then
            If errText <> "" Then
                ErrMsg(errText, "")
            End If
            Return Nothing
        End If

        NormalizeRule(rule)

        ' Warnings are shown after normalizing, but the rule is still returned.
        If warnText <> "" Then
            ErrMsg(warnText, "")
        End If

        ' デバッグ時の出力
        Dim binsCount As Integer = 0
        If rule IsNot Nothing AndAlso rule.Bins IsNot Nothing Then
            binsCount = rule.Bins.Count
        End If
        ' rule is not Nothing here, because the core only returns True after building it.
        DebOut($"[COL][JSN][LOD][FILE:{selectedPath}][NAME:{rule.Name}][COL:{rule.TargetColumn}][BINS:{binsCount}][FB:{rule.FallbackIndex}]", CM.LVL_DEBUG)

        Return rule
    End Function

End Module
