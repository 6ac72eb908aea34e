' Loads localized user-interface strings from JSON and pushes them onto Windows Forms controls.
' UiTextLoadDefault reads the embedded UI.json resource into two dictionaries: UiTextDefault, the
' fixed baseline, and UiText, the live table. UiTextLoad can then layer one or more external files
' over UiText, and UiTextClear resets UiText to a copy of the baseline. Both load paths go through
' the same strict validator, UiTextParseJson. The lookup, formatting and apply routines all read
' these shared dictionaries. Until some load succeeds, UiText is Nothing, every lookup fails and
' the apply routines return without touching the form.
Imports System.IO
Imports System.Text
Imports System.Text.Json
Imports System.Text.RegularExpressions
Public Module UiTextManager
    ''' <summary>
    ''' A file is accepted only if its root "Version" number is exactly this value. Numbers that are
    ''' not integers or do not fit an Int32 are rejected as well.
    ''' </summary>
    Public Const UI_TEXT_JSON_VERSION As Integer = 1
    Public Const UI_TEXT_BASE_REVISION As Integer = 1

    Public Const UI_TEXT_USE_YES As Boolean = True
    Public Const UI_TEXT_USE_NO As Boolean = False

    ''' <summary>
    ''' Compared ordinally, and so case-sensitively, against the root "FileType" string of every
    ''' file parsed.
    ''' </summary>
    Public Const FILETYPE_UI_TEXT As String = "TurboGPX.UiText"
    ''' <summary>
    ''' Size cap of 1 MiB, checked before any text is read. It applies both to the embedded resource
    ''' stream and to external files.
    ''' </summary>
    Private Const UI_TEXT_FILE_MAX_BYTES As Long = 1048576
    ''' <summary>
    ''' Limits both the entries accepted from a single file and the size of the merged table after
    ''' UiTextLoad.
    ''' </summary>
    Private Const UI_TEXT_MAX_COUNT As Integer = 4096
    Private Const UI_TEXT_MAX_LENGTH As Integer = 4096
    ''' <summary>
    ''' Root object, then the "Text" object, then string values needs only a few levels. Deeper
    ''' nesting makes JsonDocument.Parse throw JsonException, which is reported as INVALID_JSON.
    ''' </summary>
    Private Const UI_TEXT_JSON_MAX_DEPTH As Integer = 8
    ''' <summary>
    ''' IDs must look like "TGX_1203_0045": a digit 0 to 3, three more digits, then an underscore
    ''' and four digits. Anything else, including lowercase "tgx", fails the whole file.
    ''' </summary>
    Private ReadOnly UiIdPattern As New Regex("^TGX_[0-3][0-9]{3}_[0-9]{4}$", RegexOptions.CultureInvariant)
    ''' <summary>
    ''' Placeholders are {name} tokens whose name starts with an ASCII letter. Numeric tokens such
    ''' as "{0}" are not matched, so they are never checked or replaced.
    ''' </summary>
    Private ReadOnly UiPlaceholderPattern As New Regex("\{([A-Za-z][A-Za-z0-9_]*)\}", RegexOptions.CultureInvariant)

    ''' <summary>
    ''' Baseline from the embedded resource. It is set only by UiTextLoadDefault and never altered
    ''' by later loads.
    ''' </summary>
    Private UiTextDefault As Dictionary(Of String, String) = Nothing
    ''' <summary>
    ''' Live table read by every lookup. It is replaced as a whole, never edited in place, so a
    ''' failed load leaves the previous table intact.
    ''' </summary>
    Private UiText As Dictionary(Of String, String) = Nothing

    ''' <summary>
    ''' Returns False, and leaves both dictionaries unchanged, on any failure. Both are assigned
    ''' only after parsing succeeds.
    ''' </summary>
    Public Function UiTextLoadDefault() As Boolean
        Try
            Dim asm As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()

            Dim resourceName As String = ""
            ' Takes the first resource whose name is exactly UI.json or ends in ".UI.json", in any
            ' case. The ".UI.json" form covers names prefixed with a root namespace.
            For Each name As String In asm.GetManifestResourceNames()
                If name.Equals("UI.json", StringComparison.OrdinalIgnoreCase) OrElse
                   name.EndsWith(".UI.json", StringComparison.OrdinalIgnoreCase) Then
                    resourceName = name
                    Exit For
                End If
            Next

            If resourceName = "" Then
                DebOut("[UI ][TXT][DEF][ERR][REASON:RESOURCE_NOT_FOUND]", CM.LVL_ERR_LOW)
                Return False
            End If

            Using stream As Stream = asm.GetManifestResourceStream(resourceName)
                If stream Is Nothing Then
                    DebOut("[UI ][TXT][DEF][ERR][REASON:RESOURCE_OPEN_FAILED]", CM.LVL_ERR_LOW)
                    Return False
                End If

                ' Checked before reading, so an oversized resource is never loaded into memory.
                If stream.Length > UI_TEXT_FILE_MAX_BYTES Then
                    DebOut($"[UI ][TXT][DEF][ERR][REASON:RESOURCE_TOO_LARGE][SIZE:{stream.Length}]", CM.LVL_ERR_LOW)
                    Return False
                End If

                ' throwOnInvalidBytes makes malformed UTF-8 raise DecoderFallbackException, caught
                ' below as INVALID_UTF8. The bytes are never silently replaced.
                Dim strictUtf8 As New UTF8Encoding(encoderShouldEmitUTF8Identifier:=False, throwOnInvalidBytes:=True)
                Using reader As New StreamReader(stream, strictUtf8, detectEncodingFromByteOrderMarks:=False)
                    Dim json As String = reader.ReadToEnd()
                    Dim defaultDict As Dictionary(Of String, String) = Nothing
                    ' False disables the use filter: the baseline keeps every known ID, while
                    ' external files keep only those UiTextTable.UiTextIsUseId accepts.
                    If Not UiTextParseJson(json, resourceName, False, defaultDict) Then Return False

                    ' Two separate copies, so that merging into UiText can never change the
                    ' baseline.
                    UiTextDefault = New Dictionary(Of String, String)(defaultDict, StringComparer.Ordinal)
                    UiText = New Dictionary(Of String, String)(defaultDict, StringComparer.Ordinal)
                End Using
            End Using

            DebOut($"[UI ][TXT][DEF][OK][TOTAL:{UiText.Count}]", CM.LVL_DEBUG)
            Return True

        Catch ex As DecoderFallbackException
            DebOut($"[UI ][TXT][DEF][ERR][REASON:INVALID_UTF8]", CM.LVL_ERR_LOW)
            Return False

        Catch ex As Exception
            DebOut($"[UI ][TXT][DEF][ERR][REASON:LOAD_FAILED][EX:{ex.GetType().Name}]", CM.LVL_ERR_LOW)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Merges one external file over the current UiText. On success, entries in the file overwrite
    ''' entries with the same ID and leave the rest. Calls accumulate until UiTextClear runs.
    ''' </summary>
    Public Function UiTextLoad(fileName As String) As Boolean
        DebOut($"[UI ][TXT][LOD][BGN][FILE:{fileName}]", CM.LVL_DEBUG)

        ' A path of only spaces counts as empty.
        If fileName Is Nothing OrElse fileName.Trim() = "" Then
            DebOut($"[UI ][TXT][LOD][ERR][REASON:EMPTY_PATH]", CM.LVL_ERR_LOW)
            Return False
        End If

        If Not File.Exists(fileName) Then
            DebOut($"[UI ][TXT][LOD][ERR][REASON:FILE_NOT_FOUND][FILE:{fileName}]", CM.LVL_ERR_LOW)
            Return False
        End If

        Try
            Dim fileInfo As New FileInfo(fileName)
            If fileInfo.Length > UI_TEXT_FILE_MAX_BYTES Then
                DebOut($"[UI ][TXT][LOD][ERR][REASON:FILE_TOO_LARGE][FILE:{fileName}][SIZE:{fileInfo.Length}]", CM.LVL_ERR_LOW)
                Return False
            End If

            Dim strictUtf8 As New UTF8Encoding(encoderShouldEmitUTF8Identifier:=False, throwOnInvalidBytes:=True)
            ' Same strict decoding as the embedded resource. Invalid bytes end up in the
            ' DecoderFallbackException handler.
            Dim json As String = File.ReadAllText(fileName, strictUtf8)
            Dim loadData As Dictionary(Of String, String) = Nothing
            If Not UiTextParseJson(json, fileName, True, loadData) Then Return False

            ' If no default was loaded, the merge starts from an empty table and the file alone
            ' becomes the live text.
            Dim merged As Dictionary(Of String, String)
            If UiText Is Nothing Then
                merged = New Dictionary(Of String, String)(StringComparer.Ordinal)
            Else
                merged = New Dictionary(Of String, String)(UiText, StringComparer.Ordinal)
            End If

            For Each kvp As KeyValuePair(Of String, String) In loadData
                merged(kvp.Key) = kvp.Value
            Next

            ' The per-file limit does not bound the combined table. Example: 4000 live entries
            ' plus 200 new IDs gives 4200, which passes. 4000 plus 97 new IDs gives 4097, which
            ' rejects the whole file.
            If merged.Count > UI_TEXT_MAX_COUNT Then
                DebOut($"[UI ][TXT][LOD][ERR][REASON:MERGED_TEXT_LIMIT][FILE:{fileName}]", CM.LVL_ERR_LOW)
                Return False
            End If

            ' Swapped in only after every check passes, so a failure at any earlier step leaves
            ' the old UiText in use.
            UiText = merged
            DebOut($"[UI ][TXT][LOD][OK][FILE:{fileName}][LOAD:{loadData.Count}][TOTAL:{UiText.Count}]", CM.LVL_DEBUG)

            Return True
        Catch ex As DecoderFallbackException
            DebOut($"[UI ][TXT][LOD][ERR][REASON:INVALID_UTF8][FILE:{fileName}]", CM.LVL_ERR_LOW)
            Return False
        Catch ex As Exception
            DebOut($"[UI ][TXT][LOD][ERR][REASON:LOAD_FAILED][FILE:{fileName}][EX:{ex.GetType().Name}]", CM.LVL_ERR_LOW)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Fills loadData with validated ID/text pairs and returns True. On False, loadData may hold a
    ''' partial set, and callers discard it. A structural problem anywhere, including in an entry
    ''' that would later be skipped, rejects the whole source.
    ''' </summary>
    Private Function UiTextParseJson(json As String,
                                     sourceName As String,
                                     applyUseFilter As Boolean,
                                     ByRef loadData As Dictionary(Of String, String)) As Boolean
        ' Assigned before anything can fail, so callers never get Nothing back.
        loadData = New Dictionary(Of String, String)(StringComparer.Ordinal)

        Try
            Dim opt As New JsonDocumentOptions
            ' Strict RFC-style JSON: no trailing commas and no comments.
            opt.AllowTrailingCommas = False
            opt.CommentHandling = JsonCommentHandling.Disallow
            opt.MaxDepth = UI_TEXT_JSON_MAX_DEPTH

            Using JsonDoc As JsonDocument = JsonDocument.Parse(json, opt)
                Dim root As JsonElement = JsonDoc.RootElement
                If root.ValueKind <> JsonValueKind.Object Then
                    DebOut($"[UI ][TXT][LOD][ERR][REASON:INVALID_ROOT][FILE:{sourceName}]", CM.LVL_ERR_LOW)
                    Return False
                End If

                Dim element As JsonElement

                ' JsonDocument accepts repeated property names, and TryGetProperty would pick just
                ' one of them. Rejecting duplicates here keeps "FileType", "Version" and "Text"
                ' unambiguous. Unknown root keys are otherwise allowed.
                Dim rootNames As New HashSet(Of String)(StringComparer.Ordinal)
                For Each prop As JsonProperty In root.EnumerateObject()
                    If Not rootNames.Add(prop.Name) Then
                        DebOut($"[UI ][TXT][LOD][ERR][REASON:DUPLICATE_ROOT_KEY][FILE:{sourceName}]", CM.LVL_ERR_LOW)
                        Return False
                    End If
                Next

                If Not root.TryGetProperty("FileType", element) OrElse
                   element.ValueKind <> JsonValueKind.String OrElse
                   element.GetString() <> FILETYPE_UI_TEXT Then
                    DebOut($"[UI ][TXT][LOD][ERR][REASON:INVALID_FILETYPE][FILE:{sourceName}]", CM.LVL_ERR_LOW)
                    Return False
                End If

                Dim version As Integer = 0
                ' TryGetInt32 fails for values such as 1.5 or 3000000000, and each failure is
                ' treated as a wrong version.
                If Not root.TryGetProperty("Version", element) OrElse
                   element.ValueKind <> JsonValueKind.Number OrElse
                   Not element.TryGetInt32(version) OrElse
                   version <> UI_TEXT_JSON_VERSION Then
                    DebOut($"[UI ][TXT][LOD][ERR][REASON:INVALID_VERSION][FILE:{sourceName}]", CM.LVL_ERR_LOW)
                    Return False
                End If

                If Not root.TryGetProperty("Text", element) OrElse
                   element.ValueKind <> JsonValueKind.Object Then
                    DebOut($"[UI ][TXT][LOD][ERR][REASON:TEXT_MISSING][FILE:{sourceName}]", CM.LVL_ERR_LOW)
                    Return False
                End If

                ' Duplicate IDs inside "Text" are caught here for the same reason as duplicate
                ' root keys.
                Dim ids As New HashSet(Of String)(StringComparer.Ordinal)
                For Each uiTextSection As JsonProperty In element.EnumerateObject()
                    If Not ids.Add(uiTextSection.Name) Then
                        DebOut($"[UI ][TXT][LOD][ERR][REASON:DUPLICATE_ID][ID:{uiTextSection.Name}][FILE:{sourceName}]", CM.LVL_ERR_LOW)
                        Return False
                    End If

                    ' Validation runs in order: duplicate, ID format, string type, length, control
                    ' characters. Only then are skip rules applied, so a malformed entry fails the
                    ' file even if its ID is unknown.
                    If Not uiIdPattern.IsMatch(uiTextSection.Name) Then
                        DebOut($"[UI ][TXT][LOD][ERR][REASON:INVALID_ID][ID:{uiTextSection.Name}][FILE:{sourceName}]", CM.LVL_ERR_LOW)
                        Return False
                    End If

                    If uiTextSection.Value.ValueKind <> JsonValueKind.String Then
                        DebOut($"[UI ][TXT][LOD][ERR][REASON:INVALID_TEXT_TYPE][ID:{uiTextSection.Name}][FILE:{sourceName}]", CM.LVL_ERR_LOW)
                        Return False
                    End If

                    ' The kind was checked as String above, so this Nothing guard only ensures the
                    ' later checks always receive a non-null string.
                    Dim text As String = uiTextSection.Value.GetString()
                    If text Is Nothing Then
                        text = ""
                    End If

                    ' Counts UTF-16 code units, not bytes or visible characters.
                    If text.Length > UI_TEXT_MAX_LENGTH Then
                        DebOut($"[UI ][TXT][LOD][ERR][REASON:TEXT_TOO_LONG][ID:{uiTextSection.Name}][FILE:{sourceName}]", CM.LVL_ERR_LOW)
                        Return False
                    End If

                    If UiTextHasInvalidControlChar(text) Then
                        DebOut($"[UI ][TXT][LOD][ERR][REASON:INVALID_CONTROL_CHAR][ID:{uiTextSection.Name}][FILE:{sourceName}]", CM.LVL_ERR_LOW)
                        Return False
                    End If

                    ' Well-formed but unknown IDs are skipped and logged, not rejected, so a file
                    ' may carry extra entries.
                    If Not UiTextTable.UiTextIsKnownId(uiTextSection.Name) Then
                        DebOut($"[UI ][TXT][LOD][SKP][REASON:UNKNOWN_ID][ID:{uiTextSection.Name}]", CM.LVL_DEBUG)
                        Continue For
                    End If

                    If applyUseFilter AndAlso Not UiTextTable.UiTextIsUseId(uiTextSection.Name) Then
                        DebOut($"[UI ][TXT][LOD][SKP][REASON:USE_NO][ID:{uiTextSection.Name}]", CM.LVL_DEBUG)
                        Continue For
                    End If

                    ' Counts only entries actually added. Skipped unknown or unused IDs do not use
                    ' up the quota.
                    If loadData.Count >= UI_TEXT_MAX_COUNT Then
                        DebOut($"[UI ][TXT][LOD][ERR][REASON:TOO_MANY_TEXT][FILE:{sourceName}]", CM.LVL_ERR_LOW)
                        Return False
                    End If

                    loadData.Add(uiTextSection.Name, text)
                Next
            End Using

            Return True
        Catch ex As JsonException
            DebOut($"[UI ][TXT][LOD][ERR][REASON:INVALID_JSON][FILE:{sourceName}][LINE:{ex.LineNumber}][BYTE:{ex.BytePositionInLine}]", CM.LVL_ERR_LOW)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Drops every external override. With no baseline loaded, the live table becomes Nothing, and
    ''' lookups and apply routines then do nothing.
    ''' </summary>
    Public Sub UiTextClear()
        If UiTextDefault Is Nothing Then
            UiText = Nothing
            Return
        End If

        UiText = New Dictionary(Of String, String)(UiTextDefault, StringComparer.Ordinal)
    End Sub
    ''' <summary>
    ''' Looks up only the live table. On every failure path, text is left as "" rather than Nothing.
    ''' </summary>
    Public Function UiTextTryGetText(uiId As String,
                                     ByRef text As String) As Boolean
        text = ""

        If UiText Is Nothing Then
            Return False
        End If

        If uiId Is Nothing Then
            Return False
        End If

        If uiId = "" Then
            Return False
        End If

        If Not UiText.ContainsKey(uiId) Then
            Return False
        End If

        text = UiText(uiId)
        Return True
    End Function
    ''' <summary>
    ''' Fallback order: live table, then baseline, then defaultText, with Nothing turned into "".
    ''' The baseline step matters when UiText was built by UiTextLoad without a prior default load.
    ''' </summary>
    Public Function UiTextGetDefault(uiId As String,
                                     defaultText As String) As String
        Dim text As String = ""

        If UiTextTryGetText(uiId, text) Then
            Return text
        End If

        If UiTextDefault IsNot Nothing AndAlso UiTextDefault.ContainsKey(uiId) Then
            Return UiTextDefault(uiId)
        End If

        Return If(defaultText, "")
    End Function
    ''' <summary>
    ''' Resolves a message and fills {name} placeholders from values. The baseline entry, if there
    ''' is one, takes priority over defaultText as the reference pattern.
    ''' </summary>
    Public Function UiTextFormatNamed(uiId As String,
                                      defaultText As String,
                                      values As Dictionary(Of String, String)) As String
        Dim defaultPattern As String = If(defaultText, "")
        If UiTextDefault IsNot Nothing AndAlso UiTextDefault.ContainsKey(uiId) Then
            defaultPattern = UiTextDefault(uiId)
        End If

        Dim resultText As String = UiTextGetDefault(uiId, defaultPattern)

        ' An override whose placeholder names differ from the reference is discarded for the
        ' reference. Example: the default "{count} files" with the override "{n} files" logs
        ' PLACEHOLDER_MISMATCH and formats "{count} files".
        If Not UiTextPlaceholderMatch(defaultPattern, resultText) Then
            DebOut($"[UI ][TXT][FMT][ERR][ID:{uiId}][REASON:PLACEHOLDER_MISMATCH]", CM.LVL_ERR_LOW)
            resultText = defaultPattern
        End If

        ' With no values, the text is returned with its placeholders intact.
        If values Is Nothing Then
            Return resultText
        End If

        ' Matches are taken once from the unsubstituted text, so braces inside inserted values are
        ' never expanded.
        Dim matches As MatchCollection = uiPlaceholderPattern.Matches(resultText)
        ' Works from the last match to the first, so each Remove/Insert leaves earlier match
        ' indexes valid. Example: "{a} of {b}" with a=10 and b=20 becomes "{a} of 20", then "10 of
        ' 20". Names missing from values stay as literal {name}.
        For i As Integer = matches.Count - 1 To 0 Step -1
            Dim match As Match = matches(i)
            Dim name As String = match.Groups(1).Value

            If values.ContainsKey(name) Then
                Dim value As String = If(values(name), "")
                resultText = resultText.Remove(match.Index, match.Length).Insert(match.Index, value)
            End If
        Next

        Return resultText
    End Function
    ''' <summary>
    ''' Finds the first table entry whose ControlName matches exactly and returns that entry's live
    ''' text. Later duplicates are never consulted.
    ''' </summary>
    Public Function UiTextTryGetControlText(table() As T_UI_TEXT,
                                            controlName As String,
                                            ByRef text As String) As Boolean
        text = ""

        If table Is Nothing Then
            Return False
        End If

        If String.IsNullOrEmpty(controlName) Then
            Return False
        End If

        For Each Entry As T_UI_TEXT In table
            If Entry.ControlName = controlName Then
                Return UiTextTryGetText(Entry.UiId, text)
            End If
        Next

        Return False
    End Function
    ''' <summary>
    ''' Sets the text of each control listed in table, skipping excluded names and IDs with no live
    ''' text. Counts are logged: HIT means text was found, SET means UiModeController.CtrlTextChange
    ''' reported success.
    ''' </summary>
    Public Sub UiTextApply(frm As Form,
                           table() As T_UI_TEXT,
                           Optional excludedControlNames As HashSet(Of String) = Nothing)
        If frm Is Nothing Then
            Return
        End If

        If table Is Nothing Then
            Return
        End If

        If UiText Is Nothing Then
            DebOut($"[UI ][TXT][APL][SKP][FORM:{frm.Name}][REASON:NOT_LOADED]", CM.LVL_DEBUG)
            Return
        End If

        Dim hitCount As Integer = 0
        Dim setCount As Integer = 0

        ' Every entry is processed, so a control listed twice receives the text of its last entry.
        For Each Entry As T_UI_TEXT In table
            If excludedControlNames IsNot Nothing AndAlso
               excludedControlNames.Contains(Entry.ControlName) Then
                DebOut($"[UI ][TXT][APL][SKP][FORM:{frm.Name}][ID:{Entry.UiId}][CTRL:{Entry.ControlName}][REASON:EXCLUDED]", CM.LVL_DEBUG)
                Continue For
            End If

            Dim text As String = ""
            If Not UiTextTryGetText(Entry.UiId, text) Then
                Continue For
            End If

            hitCount += 1
            DebOut($"[UI ][TXT][APL][HIT][FORM:{frm.Name}][ID:{Entry.UiId}][CTRL:{Entry.ControlName}]", CM.LVL_DEBUG)

            If UiModeController.CtrlTextChange(Entry.ControlName, text, frm, Nothing) Then
                setCount += 1
                DebOut($"[UI ][TXT][APL][SET][FORM:{frm.Name}][ID:{Entry.UiId}][CTRL:{Entry.ControlName}]", CM.LVL_DEBUG)
            Else
                DebOut($"[UI ][TXT][APL][ERR][FORM:{frm.Name}][ID:{Entry.UiId}][CTRL:{Entry.ControlName}][REASON:TARGET_NOT_FOUND]", CM.LVL_ERR_LOW)
            End If
        Next

        DebOut($"[UI ][TXT][APL][DON][FORM:{frm.Name}][TABLE:{table.Length}][HIT:{hitCount}][SET:{setCount}]", CM.LVL_DEBUG)
    End Sub
    ''' <summary>
    ''' Resolves the text for one combo item, matching both control name and index. A matching entry
    ''' uses its own DefaultText as the final fallback, not the caller's.
    ''' </summary>
    Public Function UiTextGetComboDefault(table() As T_UI_COMBO_TEXT,
                                          controlName As String,
                                          index As Integer,
                                          defaultText As String) As String
        If table Is Nothing Then
            Return If(defaultText, "")
        End If

        For Each Entry As T_UI_COMBO_TEXT In table
            If Entry.ControlName = controlName AndAlso Entry.Index = index Then
                Return UiTextGetDefault(Entry.UiId, Entry.DefaultText)
            End If
        Next

        Return If(defaultText, "")
    End Function
    ''' <summary>
    ''' Rewrites string items of unbound combo boxes in place. Every mismatch is skipped without
    ''' logging, unlike UiTextApply.
    ''' </summary>
    Public Sub UiTextApplyCombo(frm As Form,
                                table() As T_UI_COMBO_TEXT)
        If frm Is Nothing Then
            Return
        End If

        If table Is Nothing Then
            Return
        End If

        If UiText Is Nothing Then
            Return
        End If

        For Each Entry As T_UI_COMBO_TEXT In table
            Dim text As String = ""
            If Not UiTextTryGetText(Entry.UiId, text) Then
                Continue For
            End If

            Dim ctrl As Control = UiTextFindControl(frm, Entry.ControlName)
            If ctrl Is Nothing Then
                Continue For
            End If

            Dim cmb As ComboBox = TryCast(ctrl, ComboBox)
            If cmb Is Nothing Then
                Continue For
            End If

            ' Items of a data-bound ComboBox cannot be modified directly, so bound combos are left
            ' alone.
            If cmb.DataSource IsNot Nothing Then
                Continue For
            End If

            ' Indexes outside the current item list are ignored rather than raising an exception.
            If Entry.Index < 0 OrElse
               Entry.Index >= cmb.Items.Count Then
                Continue For
            End If

            ' Only plain string items are replaced, so object items and their identity are
            ' preserved.
            If Not TypeOf cmb.Items(Entry.Index) Is String Then
                Continue For
            End If

            cmb.Items(Entry.Index) = text
        Next
    End Sub
    ''' <summary>
    ''' Sets ListView column header texts. Each entry names the ListView and a zero-based column
    ''' index; missing controls, non-ListView controls and out-of-range indexes are skipped.
    ''' </summary>
    Public Sub UiTextApplyColumns(frm As Form,
                                  table() As T_UI_COLUMN_TEXT)
        If frm Is Nothing Then
            Return
        End If

        If table Is Nothing Then
            Return
        End If

        If UiText Is Nothing Then
            Return
        End If

        For Each Entry As T_UI_COLUMN_TEXT In table
            Dim text As String = ""
            If Not UiTextTryGetText(Entry.UiId, text) Then
                Continue For
            End If

            Dim ctrl As Control = UiTextFindControl(frm, Entry.ListViewName)
            If ctrl Is Nothing Then
                Continue For
            End If

            Dim lv As ListView = TryCast(ctrl, ListView)
            If lv Is Nothing Then
                Continue For
            End If

            If Entry.ColumnIndex < 0 OrElse
               Entry.ColumnIndex >= lv.Columns.Count Then
                Continue For
            End If

            lv.Columns(Entry.ColumnIndex).Text = text
        Next
    End Sub
    ''' <summary>
    ''' Depth-first, pre-order search by exact Name. It returns the root itself if that matches,
    ''' otherwise the first match found among the children in collection order.
    ''' </summary>
    Private Function UiTextFindControl(root As Control, controlName As String) As Control
        If root Is Nothing Then
            Return Nothing
        End If

        If root.Name = controlName Then
            Return root
        End If

        For Each child As Control In root.Controls
            Dim ctrl As Control = UiTextFindControl(child, controlName)
            If ctrl IsNot Nothing Then
                Return ctrl
            End If
        Next

        Return Nothing
    End Function
    ''' <summary>
    ''' Rejects text that contains any character from U+0000 to U+001F other than tab, CR and LF.
    ''' For example, a bell U+0007 fails the file, while "a\tb\r\n" passes. DEL and higher code
    ''' points are allowed.
    ''' </summary>
    Private Function UiTextHasInvalidControlChar(text As String) As Boolean
        If text Is Nothing Then
            Return False
        End If

        For Each ch As Char In text
            Select Case AscW(ch)
                Case 0 To 31
                    If ch <> ControlChars.Tab AndAlso
                       ch <> ControlChars.Cr AndAlso
                       ch <> ControlChars.Lf Then
                        Return True
                    End If
                Case Else
            End Select
        Next

        Return False
    End Function
    ''' <summary>
    ''' Collects distinct placeholder names, so repeats collapse. Returns an empty set for Nothing.
    ''' </summary>
    Private Function UiTextPlaceholderNames(text As String) As HashSet(Of String)
        Dim names As New HashSet(Of String)(StringComparer.Ordinal)

        If text Is Nothing Then
            Return names
        End If

        For Each Match As Match In uiPlaceholderPattern.Matches(text)
            names.Add(Match.Groups(1).Value)
        Next

        Return names
    End Function
    ''' <summary>
    ''' Compares name sets only, so order and repetition are ignored. "{a} {b}" matches "{b}{a}{a}",
    ''' two texts without placeholders match, and "{a}" does not match "{a}{c}".
    ''' </summary>
    Private Function UiTextPlaceholderMatch(defaultText As String, text As String) As Boolean
        Dim names As HashSet(Of String) = UiTextPlaceholderNames(defaultText)
        Dim textNames As HashSet(Of String) = UiTextPlaceholderNames(text)
        Return names.SetEquals(textNames)
    End Function
End Module
