' Rebuilds each list row's T_GPX_LISTITEM tag from the text the row currently shows, and writes
' chosen tag fields back into the row's columns. BuildRowTagsFromLvw copies the old tag into a
' fresh object, re-reads the editable columns on top of it, and swaps the fresh object in.
' ApplyTagsToLvwMap then formats the selected fields back into text. Both directions use the
' invariant culture, so a value survives the round trip apart from the rounding of the chosen
' format.
Option Strict On
Option Explicit On

Imports System.Globalization

Module MapTagManualBridge

    ''' <summary>
    ''' ListView ⇔ 地図 ListView の同期前処理。
    ''' 両者を読み込んだ後に「地図 ListView の全アイテムTAG」を更新しておき、
    ''' その後 ApplyTagsToLvwMap() でテキストを広げる使い方を想定する。
    ''' </summary>
    Public Sub BuildRowTagsFromLvw(lv As ListView)
        If lv Is Nothing OrElse lv.Items.Count = 0 Then Return

        For i As Integer = 0 To lv.Items.Count - 1
            Dim it = lv.Items(i)
            If it Is Nothing Then Continue For

            Dim row = TryCast(it.Tag, frmMain.T_GPX_LISTITEM)
            ' A new object always replaces the tag, so code still holding the previous tag keeps
            ' its old values. The four optional measures start as NaN, so a row with no previous
            ' tag reads as "no value" rather than zero.
            Dim newTag As New frmMain.T_GPX_LISTITEM()
            newTag.Speed = Double.NaN
            newTag.Distance = Double.NaN
            newTag.Gap = Double.NaN
            newTag.Slope = Double.NaN

            ' Fields with no column of their own (HeadingDeg, HR, Cadence, Power, AirTemp,
            ' RawSpeed, RawCourse, MatchId, IsInterpolated) survive only through this copy;
            ' without a previous tag they keep their defaults.
            If row IsNot Nothing Then
                newTag.TimeUtc = row.TimeUtc
                newTag.Latitude = row.Latitude
                newTag.Longitude = row.Longitude
                newTag.Elevation = row.Elevation
                newTag.Speed = row.Speed
                newTag.Distance = row.Distance
                newTag.Gap = row.Gap
                newTag.Slope = row.Slope
                newTag.Heading = row.Heading
                newTag.HeadingDeg = row.HeadingDeg
                newTag.HR = row.HR
                newTag.Cadence = row.Cadence
                newTag.Power = row.Power
                newTag.AirTemp = row.AirTemp
                newTag.RawSpeed = row.RawSpeed
                newTag.RawCourse = row.RawCourse
                newTag.Label = row.Label
                newTag.Description = row.Description
                newTag.MatchId = row.MatchId
                newTag.IsInterpolated = row.IsInterpolated
            End If

            ' 表示テキストを基準に値を読み直す
            newTag.Latitude = SafeParseDouble(GetSubText(it, LVW_LATI))
            newTag.Longitude = SafeParseDouble(GetSubText(it, LVW_LONG))
            newTag.Elevation = SafeParseDouble(GetSubText(it, LVW_ELEV))
            ' Optional measures fall back to the copied value, or NaN, when the text doesn't
            ' parse. A blank cell that ApplyTagsToLvwMap wrote for NaN therefore reads back as
            ' NaN.
            newTag.Speed = SafeParseOptionalDouble(GetSubText(it, LVW_SPED), newTag.Speed)
            newTag.Distance = SafeParseOptionalDouble(GetSubText(it, LVW_DIST), newTag.Distance)
            newTag.Gap = SafeParseOptionalDouble(GetSubText(it, LVW_DGAP), newTag.Gap)
            newTag.Slope = SafeParseOptionalDouble(GetSubText(it, LVW_SLOP), newTag.Slope)
            ' Text columns are taken exactly as shown, so a missing column gives an empty string,
            ' not the previous value.
            newTag.Heading = GetSubText(it, LVW_HEAD)
            newTag.Label = GetSubText(it, LVW_LABL)
            newTag.Description = GetSubText(it, LVW_DESC)
            newTag.TimeUtc = CM.ParseLocalTimeToUtc(GetSubText(it, LVW_TIME), Nothing, newTag.TimeUtc)

            it.Tag = newTag
        Next
    End Sub

    ''' <summary>
    ''' 地図 ListView のテキストを Tag （T_GPX_LISTITEM）に合わせて書き戻す。
    ''' applyXxxx=True の項目だけ反映する。
    ''' </summary>
    Public Sub ApplyTagsToLvwMap(lv As ListView,
                                 Optional applyTime As Boolean = False,
                                 Optional applyLatLng As Boolean = False,
                                 Optional applyElev As Boolean = True,
                                 Optional applySpeed As Boolean = True,
                                 Optional applyDist As Boolean = True,
                                 Optional applyGap As Boolean = True,
                                 Optional applySlope As Boolean = True,
                                 Optional applyHeading As Boolean = True,
                                 Optional applyLabel As Boolean = True,
                                 Optional applyDescription As Boolean = True)

        If lv Is Nothing OrElse lv.Items.Count = 0 Then Return

        ' Invariant formatting keeps "." as the decimal separator whatever the user's locale,
        ' which matches how SafeParseDouble reads the values back.
        Dim ci As CultureInfo = CultureInfo.InvariantCulture

        ' Repainting is suspended while many cells change. The Finally makes EndUpdate run even if
        ' a cell write throws, otherwise the list would stay frozen.
        lv.BeginUpdate()
        Try
            For i As Integer = 0 To lv.Items.Count - 1
                Dim it = lv.Items(i)
                If it Is Nothing Then Continue For

                Dim row = TryCast(it.Tag, frmMain.T_GPX_LISTITEM)
                ' Rows without a T_GPX_LISTITEM tag are left untouched, so BuildRowTagsFromLvw
                ' needs to have run first.
                If row Is Nothing Then Continue For

                If applyTime Then
                    ' Date.MinValue means no time and gives a blank cell. Otherwise the value is
                    ' marked UTC, whatever Kind it carried, and converted to myTimeZone, or to the
                    ' machine's local zone when myTimeZone is Nothing.
                    it.SubItems(LVW_TIME).Text = If(row.TimeUtc = Date.MinValue, "",
                        TimeZoneInfo.ConvertTimeFromUtc(DateTime.SpecifyKind(row.TimeUtc, DateTimeKind.Utc), If(myTimeZone, TimeZoneInfo.Local)).ToString("yyyy-MM-dd HH:mm:ss.fff", ci))
                End If

                If applyLatLng Then
                    it.SubItems(LVW_LATI).Text = row.Latitude.ToString("F10", ci)
                    it.SubItems(LVW_LONG).Text = row.Longitude.ToString("F10", ci)
                End If

                If applyElev Then
                    ' Unlike the fields below, elevation has no NaN check, so it always shows a
                    ' number; F2 turns 12.3456 into "12.35".
                    it.SubItems(LVW_ELEV).Text = row.Elevation.ToString("F2", ci)
                End If

                If applySpeed Then
                    it.SubItems(LVW_SPED).Text = If(Double.IsNaN(row.Speed), String.Empty, row.Speed.ToString("F2", ci))
                End If

                If applyDist Then
                    it.SubItems(LVW_DIST).Text = If(Double.IsNaN(row.Distance), String.Empty, row.Distance.ToString("F2", ci))
                End If

                If applyGap Then
                    it.SubItems(LVW_DGAP).Text = If(Double.IsNaN(row.Gap), String.Empty, row.Gap.ToString("F2", ci))
                End If

                If applySlope Then
                    it.SubItems(LVW_SLOP).Text = If(Double.IsNaN(row.Slope), String.Empty, row.Slope.ToString("F2", ci))
                End If

                If applyHeading Then
                    it.SubItems(LVW_HEAD).Text = row.Heading
                End If

                If applyLabel Then
                    it.SubItems(LVW_LABL).Text = row.Label
                End If

                If applyDescription Then
                    it.SubItems(LVW_DESC).Text = row.Description
                End If
            Next
        Finally
            lv.EndUpdate()
        End Try
    End Sub

    Private Function GetSubText(it As ListViewItem, col As Integer) As String
        If it Is Nothing Then Return ""
        ' A negative or out-of-range column returns an empty string instead of throwing, so rows
        ' with fewer subitems parse as empty.
        If col < 0 OrElse col >= it.SubItems.Count Then Return ""
        Return If(it.SubItems(col).Text, "")
    End Function

    Private Function SafeParseDouble(s As String) As Double
        Dim v As Double
        ' NumberStyles.Float accepts surrounding spaces, a sign, a decimal point and an exponent,
        ' but no thousands separator.
        If Double.TryParse(s, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, v) Then
            Return v
        End If
        Return 0.0
    End Function

    ''' <summary>
    ''' Parses the same way as SafeParseDouble, but the caller chooses the result of a failed parse.
    ''' For example "abc" with a fallback of NaN gives NaN.
    ''' </summary>
    Private Function SafeParseOptionalDouble(s As String, fallbackValue As Double) As Double
        Dim v As Double
        If Double.TryParse(s, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, v) Then
            Return v
        End If
        Return fallbackValue
    End Function

End Module
