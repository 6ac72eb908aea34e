' Loads a ghost definition JSON file, checks it, and copies its settings into the map form's ghost
' controls. LoadGhostJsonFileToForm runs LoadGhostJsonFile (existence and size checks, UTF-8 read,
' parse, header check, settings, ghost array, validation) and then ApplyGhostJsonToForm, stopping
' at the first step that returns False and passing its user-facing text back through the ByRef
' message. Parsing fills a T_GHOST_JSON_FILE tree through case-insensitive key readers that fall
' back to defaults when a key is missing or unparsable, so absent optional sections keep default
' values instead of failing. Only the first ghost drives the per-ghost form controls; the whole
' data object is stored on the form.
Option Strict On
Option Explicit On
Imports System.Globalization
Imports Newtonsoft.Json.Linq

Public Module GhostJsonModule

    '==============================================================================
    ' 定数
    '==============================================================================
    Public Const GHOST_JSON_FILETYPE As String = "TurboGPX.Ghost"
    ''' <summary>
    ''' Must match exactly; any other value is rejected, including the 0 that ReadJsonInteger
    ''' returns when "Version" is missing or unparsable.
    ''' </summary>
    Public Const GHOST_JSON_VERSION As Integer = 1
    ''' <summary>
    ''' Cap on ghosts kept by ReadGhostJsonGhosts; entries past the cap are dropped with a log line,
    ''' not treated as an error.
    ''' </summary>
    Public Const GHOST_JSON_MAX_COUNT_DEFAULT As Integer = 9

    '==============================================================================
    ' ゴーストJSONデータ
    '==============================================================================
    Public Class T_GHOST_JSON_FILE
        ''' <summary>
        ''' Set to the path given to LoadGhostJsonFile and later shown in the form's ghost file box.
        ''' </summary>
        Public SourceFileName As String = ""
        Public FileType As String = ""
        Public Version As Integer = 0

        ''' <summary>
        ''' Created with the file object, so a file without "Settings" keeps these defaults rather
        ''' than leaving the field Nothing.
        ''' </summary>
        Public Settings As New T_GHOST_JSON_SETTINGS
        Public Ghosts As New List(Of T_GHOST_JSON_GHOST)
    End Class
    ''' <summary>
    ''' Global ghost options read from the "Settings" object; every field keeps its default when its
    ''' key is absent.
    ''' </summary>
    Public Class T_GHOST_JSON_SETTINGS

        Public UseRawStart As Boolean = False
        Public InterpolateCrossing As Boolean = False

        ''' <summary>
        ''' -1 means no usable position (missing key or unknown name); ApplyGhostJsonToForm then
        ''' leaves the combo selection as it was.
        ''' </summary>
        Public HudPosition As Integer = -1
        ''' <summary>
        ''' OR of the mask values of all recognised HUD item names; 0 when "Items" is missing or
        ''' every name is unknown, and it is still passed to the form in that case.
        ''' </summary>
        Public HudMask As UInteger = 0

        Public StartLine As New T_GHOST_JSON_LINE
        Public EndLine As New T_GHOST_JSON_LINE

    End Class
    ''' <summary>
    ''' Line between two lat/lon points; while Enabled is False ReadGhostJsonLine keeps all
    ''' coordinates at 0 and the form's line is cleared.
    ''' </summary>
    Public Class T_GHOST_JSON_LINE
        Public Enabled As Boolean = False
        Public Lat1 As Double = 0
        Public Lon1 As Double = 0
        Public Lat2 As Double = 0
        Public Lon2 As Double = 0
    End Class
    ''' <summary>
    ''' One entry of the "Ghosts" array; these defaults match the ones ReadGhostJsonGhosts passes
    ''' for missing keys.
    ''' </summary>
    Public Class T_GHOST_JSON_GHOST

        Public Enabled As Boolean = True
        Public GpxFileName As String = ""

        Public CursorFolder As String = ""
        ''' <summary>
        ''' Not range-checked when read; ApplyGhostJsonToForm clamps it into the trackbar's range.
        ''' </summary>
        Public CursorOpacity As Integer = 128

        Public ShowCursor As Boolean = False
        Public ShowTrack As Boolean = False

    End Class

    '==============================================================================
    ' UI反映
    '==============================================================================
    Public Function LoadGhostJsonFileToForm(frm As frmMap, _
        filePath As String, ByRef message As String) As Boolean

        ' If loading fails, ApplyGhostJsonToForm is never called, and its own guards run before it
        ' writes any control, so a False return leaves the form unchanged.
        Dim data As T_GHOST_JSON_FILE = Nothing

        DebOut("[GJS][FRM][STA][File:" & filePath & "]", CM.LVL_DEBUG)

        If Not LoadGhostJsonFile(filePath, data, message) Then
            DebOut("[GJS][FRM][NG ][Load][Msg:" & message & "]", CM.LVL_DEBUG)
            Return False
        End If

        If Not ApplyGhostJsonToForm(frm, data, message) Then
            DebOut("[GJS][FRM][NG ][Apply][Msg:" & message & "]", CM.LVL_DEBUG)
            Return False
        End If

        ' Both steps succeeded here, so data is non-Nothing and holds at least one ghost.
        DebOut("[GJS][FRM][END][Ghosts:" _
            & data.Ghosts.Count.ToString & "]", CM.LVL_DEBUG)

        Return True

    End Function

    '==============================================================================
    ' JSONロード・パース
    '==============================================================================
    Public Function LoadGhostJsonFile(filePath As String, _
        ByRef data As T_GHOST_JSON_FILE, ByRef message As String) As Boolean

        ' Outputs are reset first; early failures return data as Nothing, but failures after the
        ' header is read return a partly filled object, so callers must go by the return value.
        data = Nothing
        message = ""
        DebOut("[GJS][LOD][STA][File:" & filePath & "]", CM.LVL_DEBUG)

        If filePath = "" Then
            message = "Ghost JSON file is not selected."
            DebOut("[GJS][LOD][NG ][Reason=NoFile]", CM.LVL_DEBUG)
            Return False
        End If

        If Not System.IO.File.Exists(filePath) Then
            message = "Ghost JSON file was not found. Check the file path."
            DebOut("[GJS][LOD][NG ][Reason=NotFound][File:" & filePath & "]", CM.LVL_DEBUG)
            Return False
        End If

        ' One message covers both the empty and the oversized case.
        If Not IsFileSizeAllowed(filePath, JSON_MAX_FILE_KB) Then
            message = "Ghost JSON file is empty or too large. " & _
                "Maximum size: " & JSON_MAX_FILE_KB.ToString & " KB"
            Return False
        End If

        Dim jsonText As String
        Dim root As JObject
        Try
            ' JObject.Parse throws when the root is not an object (for example a top-level array)
            ' or the text is malformed; both end in the same format message.
            jsonText = System.IO.File.ReadAllText(filePath, System.Text.Encoding.UTF8)
            DebOut("[GJS][LOD][TXT][Len:" & jsonText.Length & "]", CM.LVL_DEBUG)
            root = JObject.Parse(jsonText)
            DebOut("[GJS][LOD][PAR][OK]", CM.LVL_DEBUG)
        Catch ex As Exception
            message = "Could not load the ghost JSON file. Check the file format."
            DebOut("[GJS][LOD][NG ][Reason=Parse][Msg:" & ex.Message & "]", CM.LVL_DEBUG)
            Return False
        End Try

        ' From here data is non-Nothing even on failure.
        data = New T_GHOST_JSON_FILE
        data.SourceFileName = filePath
        data.FileType = ReadJsonString(root, "FileType", "")
        data.Version = ReadJsonInteger(root, "Version", 0)
        DebOut("[GJS][LOD][HDR][FileType:" & data.FileType & "]" _
            & "[Version:" & data.Version.ToString & "]", CM.LVL_DEBUG)

        ' Plain string comparison, so the file type must match exactly, including case.
        If data.FileType <> GHOST_JSON_FILETYPE Then
            message = "Invalid ghost JSON file type."
            DebOut("[GJS][LOD][NG ][Reason=FileType][Value:" & _
                data.FileType & "]", CM.LVL_DEBUG)
            Return False
        End If

        If data.Version <> GHOST_JSON_VERSION Then
            message = "Unsupported ghost JSON version."
            DebOut("[GJS][LOD][NG ][Reason=Version][Value:" & _
                data.Version.ToString & "]", CM.LVL_DEBUG)
            Return False
        End If

        ' Settings are read before ghosts, so an enabled but broken start or end line fails the
        ' whole load even when every ghost is fine.
        If Not ReadGhostJsonSettings(root, data.Settings, message) Then
            DebOut("[GJS][LOD][NG ][Reason=Settings][Msg:" & message & "]", CM.LVL_DEBUG)
            Return False
        End If
        If Not ReadGhostJsonGhosts(root, data.Ghosts, message) Then
            DebOut("[GJS][LOD][NG ][Reason=Ghosts][Msg:" & message & "]", CM.LVL_DEBUG)
            Return False
        End If

        ' Runs after the ghost cap was applied, so only the kept ghosts are checked for GPX files.
        If Not ValidateGhostJson(data, message) Then
            DebOut("[GJS][LOD][NG ][Reason=Validate][Msg:" & message & "]", CM.LVL_DEBUG)
            Return False
        End If

        DebOut("[GJS][LOD][END][Ghosts:" & data.Ghosts.Count.ToString & "]" _
            & "[HudMask:" & data.Settings.HudMask.ToString & "]", CM.LVL_DEBUG)
        Return True
    End Function
    ''' <summary>
    ''' All guards come before any control is written, so a False return changes nothing on the
    ''' form; the empty-ghost check repeats validation because this function is public and may
    ''' receive data not built by LoadGhostJsonFile.
    ''' </summary>
    Public Function ApplyGhostJsonToForm(frm As frmMap, _
        data As T_GHOST_JSON_FILE, ByRef message As String) As Boolean

        message = ""
        DebOut("[GJS][APP][STA]", CM.LVL_DEBUG)

        If frm Is Nothing Then
            message = "Map form is not ready."
            DebOut("[GJS][APP][NG ][Reason=NoForm]", CM.LVL_DEBUG)
            Return False
        End If

        If data Is Nothing Then
            message = "Ghost JSON data is empty."
            DebOut("[GJS][APP][NG ][Reason=NoData]", CM.LVL_DEBUG)
            Return False
        End If

        If data.Ghosts Is Nothing OrElse data.Ghosts.Count <= 0 Then
            message = "Ghost JSON has no ghosts."
            DebOut("[GJS][APP][NG ][Reason=NoGhost]", CM.LVL_DEBUG)
            Return False
        End If

        Dim ghost As T_GHOST_JSON_GHOST
        ' Only the first ghost fills the single-ghost controls, even when it is disabled; the
        ' others reach the form only through GhostJsonData.
        ghost = data.Ghosts(0)
        DebOut("[GJS][APP][GHT][Enabled:" & ghost.Enabled.ToString & "]" _
            & "[File:" & ghost.GpxFileName & "]" _
            & "[Cursor:" & ghost.CursorFolder & "]", CM.LVL_DEBUG)
        frm.GhostJsonEnabled = ghost.Enabled
        frm.GhostJsonLoaded = True
        frm.GhostJsonData = data

        frm.txtGhostFile.Text = data.SourceFileName
        frm.txtGhostPin.Text = ghost.CursorFolder

        ' Clamped into the trackbar's range so Value is never set outside Minimum and Maximum;
        ' with a range of 0 to 255, a JSON value of 300 becomes 255 and -5 becomes 0.
        Dim pinOpacity As Integer
        pinOpacity = ghost.CursorOpacity
        If pinOpacity < frm.tbrGhostPin.Minimum Then
            pinOpacity = frm.tbrGhostPin.Minimum
        End If
        If pinOpacity > frm.tbrGhostPin.Maximum Then
            pinOpacity = frm.tbrGhostPin.Maximum
        End If
        frm.tbrGhostPin.Value = pinOpacity
        DebOut("[GJS][APP][PIN][Json:" & ghost.CursorOpacity.ToString & "]" _
            & "[UI:" & pinOpacity.ToString & "]" _
            & "[Min:" & frm.tbrGhostPin.Minimum.ToString & "]" _
            & "[Max:" & frm.tbrGhostPin.Maximum.ToString & "]", CM.LVL_DEBUG)

        frm.chkGhostMarker.Checked = ghost.ShowCursor
        frm.chkGhostTrack.Checked = ghost.ShowTrack

        frm.chkGhostRaw.Checked = data.Settings.UseRawStart
        frm.chkGhostCross.Checked = data.Settings.InterpolateCrossing
        ' Applied only when it is a valid index: with four items, 2 selects the third entry, while
        ' 7 is logged and skipped, keeping the current selection.
        If data.Settings.HudPosition >= 0 Then
            If data.Settings.HudPosition < frm.cmbGhostHUDPos.Items.Count Then
                frm.cmbGhostHUDPos.SelectedIndex = data.Settings.HudPosition
                DebOut("[GJS][APP][HUD][Pos:" & data.Settings.HudPosition.ToString & "]" _
                    & "[Mask:" & data.Settings.HudMask.ToString & "]", CM.LVL_DEBUG)
            Else
                DebOut("[GJS][APP][HUD][Pos:" & data.Settings.HudPosition.ToString & "]" _
                    & "[Reason=OutOfRange]" _
                    & "[Count:" & frm.cmbGhostHUDPos.Items.Count.ToString & "]", CM.LVL_DEBUG)
            End If
        Else
            DebOut("[GJS][APP][HUD][Pos:Skip]" _
                & "[Mask:" & data.Settings.HudMask.ToString & "]", CM.LVL_DEBUG)
        End If
        ' The mask is applied whether or not the position was usable.
        frm.SetGhostHudMask(data.Settings.HudMask)

        ' Start line first, then end line; each is either applied or cleared, so lines from an
        ' earlier load never survive.
        ApplyGhostJsonLineToForm(frm, data.Settings.StartLine, True)
        ApplyGhostJsonLineToForm(frm, data.Settings.EndLine, False)

        DebOut("[GJS][APP][END]" _
            & "[Enabled:" & frm.GhostJsonEnabled.ToString & "]" _
            & "[Raw:" & frm.chkGhostRaw.Checked.ToString & "]" _
            & "[Cross:" & frm.chkGhostCross.Checked.ToString & "]" _
            & "[Track:" & frm.chkGhostTrack.Checked.ToString & "]" _
            & "[Marker:" & frm.chkGhostMarker.Checked.ToString & "]", _
            CM.LVL_DEBUG)

        Return True
    End Function
    ''' <summary>
    ''' A missing or non-object "Settings" is not an error; settings then keeps its current values,
    ''' which are the defaults for a fresh file object, and the line readers are not called.
    ''' </summary>
    Private Function ReadGhostJsonSettings(root As JObject, _
        settings As T_GHOST_JSON_SETTINGS, ByRef message As String) As Boolean

        message = ""
        Dim settingsObj As JObject
        settingsObj = ReadJsonObject(root, "Settings")
        If settingsObj Is Nothing Then
            DebOut("[GJS][SET][SKP][Reason=NoSettings]", CM.LVL_DEBUG)
            Return True
        End If

        settings.UseRawStart = ReadJsonBoolean(settingsObj, "UseRawStart", False)
        settings.InterpolateCrossing = ReadJsonBoolean(settingsObj, "InterpolateCrossing", False)
        DebOut("[GJS][SET][VAL][Raw:" & settings.UseRawStart.ToString & "]" _
            & "[Cross:" & settings.InterpolateCrossing.ToString & "]", CM.LVL_DEBUG)

        Dim hudObj As JObject
        hudObj = ReadJsonObject(settingsObj, "Hud")
        If Not hudObj Is Nothing Then
            ' Position and mask are overwritten only when a "Hud" object exists.
            settings.HudPosition = ReadHudPosition(hudObj, "Position", -1)
            settings.HudMask = ReadHudItems(hudObj)
            DebOut("[GJS][SET][HUD][Pos:" & settings.HudPosition.ToString & "]" _
                & "[Mask:" & settings.HudMask.ToString & "]", CM.LVL_DEBUG)
        Else
            DebOut("[GJS][SET][HUD][SKP][Reason=NoHud]", CM.LVL_DEBUG)
        End If

        ' A line failure returns False with ReadGhostJsonLine's message, such as "StartLine is
        ' invalid.".
        If Not ReadGhostJsonLine(settingsObj, "StartLine", settings.StartLine, message) Then
            Return False
        End If
        If Not ReadGhostJsonLine(settingsObj, "EndLine", settings.EndLine, message) Then
            Return False
        End If
        DebOut("[GJS][SET][END]" _
            & "[Start:" & settings.StartLine.Enabled.ToString & "]" _
            & "[End:" & settings.EndLine.Enabled.ToString & "]", CM.LVL_DEBUG)

        Return True
    End Function
    ''' <summary>
    ''' The list is cleared first so it holds only this file's ghosts; a missing or non-array
    ''' "Ghosts" fails here, while an empty array passes and is rejected later by ValidateGhostJson.
    ''' </summary>
    Private Function ReadGhostJsonGhosts(root As JObject, _
        ghosts As List(Of T_GHOST_JSON_GHOST), ByRef message As String) As Boolean

        message = ""
        ghosts.Clear()

        Dim ghostArray As JArray
        ghostArray = TryCast(ReadJsonToken(root, "Ghosts"), JArray)
        If ghostArray Is Nothing Then
            message = "Ghost JSON has no ghosts."
            DebOut("[GJS][GHT][NG ][Reason=NoArray]", CM.LVL_DEBUG)
            Return False
        End If

        DebOut("[GJS][GHT][STA][JsonCount:" & ghostArray.Count.ToString & "]" _
            & "[Max:" & GHOST_JSON_MAX_COUNT_DEFAULT.ToString & "]", CM.LVL_DEBUG)

        Dim si As Integer
        Dim go As JObject
        Dim tg As T_GHOST_JSON_GHOST

        For si = 0 To ghostArray.Count - 1

            ' Compares kept ghosts, not the index, so skipped entries do not use up the cap; with
            ' 12 object entries, indices 0 to 8 are added and index 9 logs Ignored:3 and stops.
            If ghosts.Count >= GHOST_JSON_MAX_COUNT_DEFAULT Then
                DebOut("[GJS][GHT][LIM][Index:" & si.ToString & "]" _
                    & "[Ignored:" & (ghostArray.Count - si).ToString & "]", CM.LVL_DEBUG)
                Exit For
            End If

            ' Array items that are not objects (numbers, strings, null) are skipped without
            ' failing the load.
            go = TryCast(ghostArray(si), JObject)
            If go Is Nothing Then
                DebOut("[GJS][GHT][SKP][Index:" & si.ToString & "]" _
                    & "[Reason=NotObject]", CM.LVL_DEBUG)
                Continue For
            End If

            tg = New T_GHOST_JSON_GHOST
            ' Enabled defaults to True when missing, unlike the display flags.
            tg.Enabled = ReadJsonBoolean(go, "Enabled", True)
            tg.GpxFileName = ReadJsonString(go, "GpxFileName", "")
            tg.CursorFolder = ReadJsonString(go, "CursorFolder", "")
            tg.CursorOpacity = ReadJsonInteger(go, "CursorOpacity", 128)
            tg.ShowCursor = ReadJsonBoolean(go, "ShowCursor", False)
            tg.ShowTrack = ReadJsonBoolean(go, "ShowTrack", False)

            ghosts.Add(tg)

            DebOut("[GJS][GHT][ADD][Index:" & si.ToString & "]" _
                & "[Enabled:" & tg.Enabled.ToString & "]" _
                & "[File:" & tg.GpxFileName & "]" _
                & "[Opacity:" & tg.CursorOpacity.ToString & "]" _
                & "[Cursor:" & tg.ShowCursor.ToString & "]" _
                & "[Track:" & tg.ShowTrack.ToString & "]", CM.LVL_DEBUG)
        Next

        DebOut("[GJS][GHT][END][Count:" & ghosts.Count.ToString & "]", CM.LVL_DEBUG)
        Return True
    End Function
    ''' <summary>
    ''' The line is reset to disabled zeros first so a missing or disabled entry never keeps stale
    ''' coordinates; a missing object or Enabled false succeeds, while an enabled line needs P1 and
    ''' P2 objects each holding Lat and Lon.
    ''' </summary>
    Private Function ReadGhostJsonLine(settingsObj As JObject, key As String, _
        line As T_GHOST_JSON_LINE, ByRef message As String) As Boolean

        message = ""
        line.Enabled = False
        line.Lat1 = 0
        line.Lon1 = 0
        line.Lat2 = 0
        line.Lon2 = 0

        Dim lineObj As JObject
        lineObj = ReadJsonObject(settingsObj, key)
        If lineObj Is Nothing Then
            DebOut("[GJS][LIN][" & key & "][SKP][Reason=NoLine]", CM.LVL_DEBUG)
            Return True
        End If

        line.Enabled = ReadJsonBoolean(lineObj, "Enabled", False)
        If line.Enabled = False Then
            DebOut("[GJS][LIN][" & key & "][OFF]", CM.LVL_DEBUG)
            Return True
        End If

        Dim p1 As JObject
        Dim p2 As JObject
        p1 = ReadJsonObject(lineObj, "P1")
        p2 = ReadJsonObject(lineObj, "P2")
        If p1 Is Nothing OrElse p2 Is Nothing Then
            message = key & " is invalid."
            DebOut("[GJS][LIN][" & key & "][NG ][Reason=NoPoint]", CM.LVL_DEBUG)
            Return False
        End If

        ' Only presence is checked; a Lat or Lon that is present but null or unparsable becomes 0
        ' through ReadJsonDouble instead of failing.
        If HasJsonToken(p1, "Lat") = False OrElse HasJsonToken(p1, "Lon") = False Then
            message = key & " is invalid."
            DebOut("[GJS][LIN][" & key & "][NG ][Reason=P1]", CM.LVL_DEBUG)
            Return False
        End If

        If HasJsonToken(p2, "Lat") = False OrElse HasJsonToken(p2, "Lon") = False Then
            message = key & " is invalid."
            DebOut("[GJS][LIN][" & key & "][NG ][Reason=P2]", CM.LVL_DEBUG)
            Return False
        End If

        line.Lat1 = ReadJsonDouble(p1, "Lat", 0)
        line.Lon1 = ReadJsonDouble(p1, "Lon", 0)

        line.Lat2 = ReadJsonDouble(p2, "Lat", 0)
        line.Lon2 = ReadJsonDouble(p2, "Lon", 0)

        DebOut("[GJS][LIN][" & key & "][OK]" _
            & "[P1:" & line.Lat1.ToString("F10") & "," & line.Lon1.ToString("F10") & "]" _
            & "[P2:" & line.Lat2.ToString("F10") & "," & line.Lon2.ToString("F10") & "]", _
            CM.LVL_DEBUG)
        Return True

    End Function
    ''' <summary>
    ''' Null entries and disabled ghosts are not checked; a list whose ghosts are all disabled
    ''' passes as long as it is not empty.
    ''' </summary>
    Private Function ValidateGhostJson(data As T_GHOST_JSON_FILE, _
        ByRef message As String) As Boolean

        Dim enabledCount As Integer = 0
        message = ""
        DebOut("[GJS][VAL][STA]", CM.LVL_DEBUG)

        If data.Ghosts Is Nothing OrElse data.Ghosts.Count <= 0 Then
            message = "Ghost JSON has no ghosts."
            DebOut("[GJS][VAL][NG ][Reason=NoGhost]", CM.LVL_DEBUG)
            Return False
        End If

        Dim gi As Integer
        Dim ghost As T_GHOST_JSON_GHOST
        Dim gpxPath As String

        For gi = 0 To data.Ghosts.Count - 1
            ghost = data.Ghosts(gi)
            If ghost Is Nothing Then Continue For

            ' Trimmed only for the checks; the stored GpxFileName keeps its surrounding spaces.
            gpxPath = ghost.GpxFileName.Trim
            DebOut("[GJS][VAL][GHT][Index:" & gi.ToString & "]" _
                & "[Enabled:" & ghost.Enabled.ToString & "]" _
                & "[File:" & gpxPath & "]", CM.LVL_DEBUG)

            If ghost.Enabled = False Then Continue For
            enabledCount = enabledCount + 1

            If gpxPath = "" Then
                message = "Ghost GPX file is not set."
                DebOut("[GJS][VAL][NG ][Index:" & gi.ToString & "]" _
                    & "[Reason=NoGpx]", CM.LVL_DEBUG)
                Return False
            End If

            ' Relative paths are rejected before the existence check, so a file is never looked up
            ' relative to the working directory.
            If System.IO.Path.IsPathRooted(gpxPath) = False Then
                message = "Ghost GPX file path must be absolute."
                DebOut("[GJS][VAL][NG ][Index:" & gi.ToString & "]" _
                    & "[Reason=NotAbsolute][File:" & gpxPath & "]", CM.LVL_DEBUG)
                Return False
            End If

            If System.IO.File.Exists(gpxPath) = False Then
                message = "Ghost GPX file was not found. Check the file path."
                DebOut("[GJS][VAL][NG ][Index:" & gi.ToString & "]" _
                    & "[Reason=GpxNotFound][File:" & gpxPath & "]", CM.LVL_DEBUG)
                Return False
            End If
        Next

        DebOut("[GJS][VAL][END][OK][Enabled:" & enabledCount.ToString & "]", CM.LVL_DEBUG)
        Return True
    End Function
    ''' <summary>
    ''' Turns a parsed line into a T_GHOST_LINE for the form, or clears the form's start or end line
    ''' when the line is disabled; missing form or line only logs and returns.
    ''' </summary>
    Private Sub ApplyGhostJsonLineToForm(frm As frmMap, _
        line As T_GHOST_JSON_LINE, isStart As Boolean)

        If frm Is Nothing Then
            DebOut("[GJS][APP][LIN][NG ][Reason=NoForm]", CM.LVL_DEBUG)
            Exit Sub
        End If
        If line Is Nothing Then
            DebOut("[GJS][APP][LIN][NG ][Reason=NoLine]", CM.LVL_DEBUG)
            Exit Sub
        End If
        If line.Enabled = False Then
            If isStart Then
                DebOut("[GJS][APP][LIN][Start][Clear]", CM.LVL_DEBUG)
                frm.ClearGhostStartLine()
            Else
                DebOut("[GJS][APP][LIN][End][Clear]", CM.LVL_DEBUG)
                frm.ClearGhostGoalLine()
            End If
            Exit Sub
        End If

        Dim ghLine As New GhostManagerModule.T_GHOST_LINE
        ' ReadGhostJsonLine leaves Enabled True only after both points were found, so the line is
        ' marked valid.
        ghLine.IsValid = True
        ghLine.Lat1 = line.Lat1
        ghLine.Lon1 = line.Lon1
        ghLine.Lat2 = line.Lat2
        ghLine.Lon2 = line.Lon2

        If isStart Then
            DebOut("[GJS][APP][LIN][Start][Apply]" _
                & "[P1:" & ghLine.Lat1.ToString("F10") & "," & ghLine.Lon1.ToString("F10") & "]" _
                & "[P2:" & ghLine.Lat2.ToString("F10") & "," & ghLine.Lon2.ToString("F10") & "]", _
                CM.LVL_DEBUG)
            frm.ApplyGhostStartLine(ghLine)
        Else
            DebOut("[GJS][APP][LIN][End][Apply]" _
                & "[P1:" & ghLine.Lat1.ToString("F10") & "," & ghLine.Lon1.ToString("F10") & "]" _
                & "[P2:" & ghLine.Lat2.ToString("F10") & "," & ghLine.Lon2.ToString("F10") & "]", _
                CM.LVL_DEBUG)
            frm.ApplyGhostGoalLine(ghLine)
        End If
    End Sub
    ''' <summary>
    ''' Each item is turned into text and mapped to a mask; unknown names give 0 and are skipped,
    ''' and duplicates are harmless because of the OR, so ["SPED","sped"," dist "] gives the SPED
    ''' mask OR the DIST mask.
    ''' </summary>
    Private Function ReadHudItems(hudObj As JObject) As UInteger
        Dim mask As UInteger = 0
        Dim items As JArray = TryCast(ReadJsonToken(hudObj, "Items"), JArray)
        If items Is Nothing Then
            DebOut("[GJS][HUD][ITM][SKP][Reason=NoItems]", CM.LVL_DEBUG)
            Return mask
        End If

        Dim ii As Integer
        Dim itemName As String
        Dim itemMask As UInteger

        For ii = 0 To items.Count - 1
            ' A string item yields its raw text; an object or array item yields JSON text, which
            ' matches no name.
            itemName = items(ii).ToString
            itemMask = GetHudMaskFromName(itemName)
            If itemMask = 0 Then
                DebOut("[GJS][HUD][ITM][SKP][Index:" & ii.ToString & "]" _
                    & "[Name:" & itemName & "]" _
                    & "[Reason=Unknown]", CM.LVL_DEBUG)
                Continue For
            End If
            DebOut("[GJS][HUD][ITM][ADD][Index:" & ii.ToString & "]" _
                & "[Name:" & itemName & "]" _
                & "[Mask:" & itemMask.ToString & "]", CM.LVL_DEBUG)
            mask = mask Or itemMask

        Next

        DebOut("[GJS][HUD][ITM][END][Mask:" & mask.ToString & "]", CM.LVL_DEBUG)
        Return mask
    End Function
    ''' <summary>
    ''' The name is trimmed and upper-cased, so matching ignores case and outer spaces; several
    ''' spellings share one mask, and 0 is the result ReadHudItems treats as unknown.
    ''' </summary>
    Private Function GetHudMaskFromName(itemName As String) As UInteger

        Dim key As String
        key = itemName.Trim.ToUpperInvariant

        Select Case key
            Case "LATI" : Return GHOST_HUD_MASK_LATI
            Case "LONG" : Return GHOST_HUD_MASK_LONG
            Case "ELEV" : Return GHOST_HUD_MASK_ELEV
            Case "SPED" : Return GHOST_HUD_MASK_SPED
            Case "DIST" : Return GHOST_HUD_MASK_DIST
            Case "HEAD" : Return GHOST_HUD_MASK_HEAD
            Case "EDIF" : Return GHOST_HUD_MASK_EDIF
            Case "DDIF" : Return GHOST_HUD_MASK_DDIF
            Case "SDIF" : Return GHOST_HUD_MASK_SDIF
            Case "PDIF" : Return GHOST_HUD_MASK_PDIF
            Case "TYPE" : Return GHOST_HUD_MASK_TYPE
            Case "TDIF" : Return GHOST_HUD_MASK_TDIF
            Case "DSTB", "DSTG", "DSTB/G", "DST"
                Return GHOST_HUD_MASK_DST
            Case "TIMB", "TIMG", "TIMB/G", "TIM"
                Return GHOST_HUD_MASK_TIM
            Case Else
                Return 0UI
        End Select

    End Function
    ''' <summary>
    ''' A JSON integer is returned unchecked, and ApplyGhostJsonToForm does the range check; strings
    ''' match either word order ignoring case, so " bottomRight " becomes BOTTOMRIGHT, while a
    ''' numeric string such as "2" or "top left" with a space falls to the default.
    ''' </summary>
    Private Function ReadHudPosition(obj As JObject, _
        key As String, defaultValue As Integer) As Integer
        Dim token As JToken = ReadJsonToken(obj, key)
        If token Is Nothing Then
            Return defaultValue
        End If

        If token.Type = JTokenType.Integer Then
            Return token.Value(Of Integer)()
        End If

        Dim s As String
        s = token.ToString.Trim.ToUpperInvariant

        Select Case s
            Case "LEFTTOP", "TOPLEFT" : Return TextHUD.PANEL_POS1_LEFT_TOP
            Case "LEFTBOTTOM", "BOTTOMLEFT" : Return TextHUD.PANEL_POS1_LEFT_BOTTOM
            Case "RIGHTTOP", "TOPRIGHT" : Return TextHUD.PANEL_POS1_RIGHT_TOP
            Case "RIGHTBOTTOM", "BOTTOMRIGHT" : Return TextHUD.PANEL_POS1_RIGHT_BOTTOM
            Case Else
                Return defaultValue
        End Select

    End Function
    ''' <summary>
    ''' Key lookup ignores case, so "settings" and "Settings" both match; returns Nothing only for a
    ''' missing key or a Nothing object, because a JSON null value is still a token.
    ''' </summary>
    Private Function ReadJsonToken(obj As JObject, key As String) As JToken

        If obj Is Nothing Then Return Nothing
        Return obj.GetValue(key, StringComparison.OrdinalIgnoreCase)

    End Function
    Private Function HasJsonToken(obj As JObject, key As String) As Boolean

        ' True for a key whose value is JSON null, which later readers turn into their defaults.
        Return (ReadJsonToken(obj, key) IsNot Nothing)

    End Function
    Private Function ReadJsonObject(obj As JObject, key As String) As JObject
        Return TryCast(ReadJsonToken(obj, key), JObject)
    End Function
    ''' <summary>
    ''' A missing key gives the default; any other token gives its text, so a number 5 gives "5" and
    ''' a JSON null gives an empty string.
    ''' </summary>
    Private Function ReadJsonString(obj As JObject, _
        key As String, defaultValue As String) As String

        Dim token As JToken = ReadJsonToken(obj, key)
        If token Is Nothing Then Return defaultValue
        Return token.ToString

    End Function
    ''' <summary>
    ''' Accepts JSON booleans, integers (non-zero is True), and strings that parse as a boolean or
    ''' an integer, so "False", "1" and "0" work while "yes" gives the default.
    ''' </summary>
    Private Function ReadJsonBoolean(obj As JObject, _
        key As String, defaultValue As Boolean) As Boolean

        Dim token As JToken = ReadJsonToken(obj, key)
        If token Is Nothing Then Return defaultValue

        If token.Type = JTokenType.Boolean Then
            Return token.Value(Of Boolean)()
        ElseIf token.Type = JTokenType.Integer Then
            Return (token.Value(Of Integer)() <> 0)
        End If

        Dim b As Boolean
        If Boolean.TryParse(token.ToString, b) Then Return b

        Dim iv As Integer
        If Integer.TryParse(token.ToString, iv) Then Return (iv <> 0)

        Return defaultValue

    End Function
    ''' <summary>
    ''' Non-integer tokens are parsed from their text; "200" gives 200, while "200.5" fails to parse
    ''' and gives the default.
    ''' </summary>
    Private Function ReadJsonInteger(obj As JObject, _
        key As String, defaultValue As Integer) As Integer

        Dim token As JToken = ReadJsonToken(obj, key)
        If token Is Nothing Then Return defaultValue

        If token.Type = JTokenType.Integer Then
            Return token.Value(Of Integer)()
        End If

        Dim i As Integer
        If Integer.TryParse(token.ToString, i) Then Return i

        Return defaultValue
    End Function
    ''' <summary>
    ''' Numeric tokens convert directly; strings are parsed with the invariant culture so "35.68"
    ''' reads the same on every system locale, while "35,68" falls back to the default.
    ''' </summary>
    Private Function ReadJsonDouble(obj As JObject, _
        key As String, defaultValue As Double) As Double

        Dim token As JToken = ReadJsonToken(obj, key)
        If token Is Nothing Then Return defaultValue

        If token.Type = JTokenType.Float OrElse _
           token.Type = JTokenType.Integer Then
            Return token.Value(Of Double)()
        End If

        Dim d As Double
        If Double.TryParse(token.ToString, _
            NumberStyles.Float, CultureInfo.InvariantCulture, d) Then
            Return d
        End If

        Return defaultValue

    End Function

End Module
