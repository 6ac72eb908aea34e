' Builds the text lines of the map HUD for one GPX point, each line made of a fixed key followed
' by a value. In label-only mode the key lines are padded with spaces matching the width of sample
' values instead of real data. Otherwise each value is formatted with the invariant culture, and
' empty values are left without a unit. The same show flags remove the same lines in both modes,
' so the label layout and the value layout keep matching line counts and order. Two private
' helpers split the timestamp into date and time and attach units.
Option Strict Off
Option Explicit On

Public Module MapHudTextBuilderModule
    Private Const HUD_KEY_WIDTH As Integer = 5

    ''' <summary>
    ''' Returns an empty array when p is Nothing and labelOnly is False; label mode ignores p.
    ''' </summary>
    Public Function BuildMapHudLines(
        ByVal p As GpxPoint,
        Optional ByVal labelOnly As Boolean = False,
        Optional ByVal showHR As Boolean = True,
        Optional ByVal showCadence As Boolean = True,
        Optional ByVal showPower As Boolean = True,
        Optional ByVal showAirTemp As Boolean = True) As String()

        Dim lines As System.Collections.Generic.List(Of String) = New System.Collections.Generic.List(Of String)

        '------------------------------------------------
        ' ラベル表示
        '------------------------------------------------
        If labelOnly Then

            ' Each label is followed by as many spaces as its sample text has characters, so "NO
            ' " gets six trailing spaces from "000000" and the blank line is as wide as a filled
            ' one.
            lines.Add("NO    " & Space("000000".Length))
            lines.Add("DATE  " & Space("YYYY-MM-DD".Length))
            lines.Add("TIME  " & Space("HH:MM:SS.000".Length))
            lines.Add("LATI  " & Space("123.1234567890".Length))
            lines.Add("LONG  " & Space("123.1234567890".Length))
            lines.Add("ELEV  " & Space("1234.00 m".Length))
            lines.Add("SPED  " & Space("12345.00 km/h".Length))
            lines.Add("DIST  " & Space("12345678 m".Length))
            lines.Add("GAP   " & Space("12345678 m".Length))
            lines.Add("SLOP  " & Space("123.00 %".Length))
            ' These optional lines must be skipped under the same flags as in the value branch
            ' below, or the two arrays would no longer line up line by line.
            If showHR Then
                lines.Add("HR    " & Space("123 bpm".Length))
            End If
            If showCadence Then
                lines.Add("CAD   " & Space("123.00 rpm".Length))
            End If
            If showPower Then
                lines.Add("PWR   " & Space("1234.00 W".Length))
            End If
            If showAirTemp Then
                lines.Add("ATMP  " & Space("-123.00 C".Length))
            End If
            lines.Add("HDG   " & Space("ABC".Length))
            lines.Add("LABL  " & Space("12345678901234".Length))
            lines.Add("PHTO  " & Space("12345678.123".Length))

            Return lines.ToArray()

        End If

        '------------------------------------------------
        ' p が null の場合も空として返す
        '------------------------------------------------
        If p Is Nothing Then
            Return lines.ToArray()
        End If

        '------------------------------------------------
        ' HUD値生成
        '------------------------------------------------
        Dim hudDateText As String = ""
        Dim hudTimeText As String = ""
        ' InvariantCulture keeps "." as the decimal separator whatever the system locale is.
        Dim hudNoText As String = p.No.ToString(System.Globalization.CultureInfo.InvariantCulture)
        ' F10 prints coordinates with ten decimals, for example 35.5 becomes "35.5000000000".
        Dim hudLatText As String = p.Latitude.ToString("F10", System.Globalization.CultureInfo.InvariantCulture)
        Dim hudLonText As String = p.Longitude.ToString("F10", System.Globalization.CultureInfo.InvariantCulture)
        Dim hudAltText As String = p.Elevation.ToString("F2", System.Globalization.CultureInfo.InvariantCulture) & " m"
        ' A NaN metric turns into an empty string here, which AppendHudUnit later leaves empty, so
        ' the line shows only its key.
        Dim hudSpeedText As String = If(Double.IsNaN(p.Speed), "", p.Speed.ToString("F2", System.Globalization.CultureInfo.InvariantCulture))
        Dim hudDistText As String = If(Double.IsNaN(p.Distance), "", p.Distance.ToString("F2", System.Globalization.CultureInfo.InvariantCulture))
        Dim hudGapText As String = If(Double.IsNaN(p.Gap), "", p.Gap.ToString("F2", System.Globalization.CultureInfo.InvariantCulture))
        Dim hudSlopeText As String = If(Double.IsNaN(p.Slope), "", p.Slope.ToString("F2", System.Globalization.CultureInfo.InvariantCulture))
        ' HR uses 0 or less rather than NaN to mean "no reading", so a zero heart rate shows as
        ' blank.
        Dim hudHRText As String = If(p.HR <= 0, "", p.HR.ToString(System.Globalization.CultureInfo.InvariantCulture))
        Dim hudCadenceText As String = If(Double.IsNaN(p.Cadence), "", p.Cadence.ToString("F2", System.Globalization.CultureInfo.InvariantCulture))
        Dim hudPowerText As String = If(Double.IsNaN(p.Power), "", p.Power.ToString("F2", System.Globalization.CultureInfo.InvariantCulture))
        Dim hudAirTempText As String = If(Double.IsNaN(p.AirTemp), "", p.AirTemp.ToString("F2", System.Globalization.CultureInfo.InvariantCulture))
        ' Formatting date and time in one string with a single space between them lets
        ' SplitHudDateTime cut it into the DATE part and the "HH:mm:ss.fff" TIME part.
        Dim TimeText As String = p.Time.ToString("yyyy-MM-dd HH:mm:ss.fff", System.Globalization.CultureInfo.InvariantCulture)
        SplitHudDateTime(TimeText, hudDateText, hudTimeText)

        '------------------------------------------------
        ' 左右に分けずシンプルに生成
        '------------------------------------------------
        If p IsNot Nothing Then
            lines.Add("NO    " & hudNoText)
            lines.Add("DATE  " & hudDateText)
            lines.Add("TIME  " & hudTimeText)
            lines.Add("LATI  " & hudLatText)
            lines.Add("LONG  " & hudLonText)
            lines.Add("ELEV  " & hudAltText)
            lines.Add("SPED  " & AppendHudUnit(hudSpeedText, "km/h"))
            lines.Add("DIST  " & AppendHudUnit(hudDistText, "m"))
            lines.Add("GAP   " & AppendHudUnit(hudGapText, "m"))
            lines.Add("SLOP  " & AppendHudUnit(hudSlopeText, "%"))
            If showHR Then
                lines.Add("HR    " & AppendHudUnit(hudHRText, "bpm"))
            End If
            If showCadence Then
                lines.Add("CAD   " & AppendHudUnit(hudCadenceText, "rpm"))
            End If
            If showPower Then
                lines.Add("PWR   " & AppendHudUnit(hudPowerText, "W"))
            End If
            If showAirTemp Then
                lines.Add("ATMP  " & AppendHudUnit(hudAirTempText, "C"))
            End If
            ' Heading, label and photo name are added as they are, without a unit or NaN check.
            lines.Add("HDG   " & p.Heading)
            lines.Add("LABL  " & p.Label)
            ' The photo line shows whatever file name PhotoGpxModule returns for the point's Uid.
            lines.Add("PHTO  " & PhotoGpxModule.GetPhotoFileNameByUid(p.Uid))

        End If

        Return lines.ToArray()
    End Function

    ''' <summary>
    ''' Splits at the first space only, so everything after it, including any further spaces, goes
    ''' to timeText; with no space the whole string becomes the date and the time stays empty.
    ''' </summary>
    Private Sub SplitHudDateTime(ByVal src As String, ByRef dateText As String, ByRef timeText As String)
        dateText = ""
        timeText = ""
        If src = "" Then Return

        ' For "yyyy-MM-dd HH:mm:ss.fff" the space sits at index 10, giving the ten-character date
        ' and the twelve-character time.
        Dim idx As Integer = src.IndexOf(" "c)
        If idx < 0 Then
            dateText = src
            Return
        End If

        dateText = src.Substring(0, idx).Trim()
        timeText = src.Substring(idx + 1).Trim()
    End Sub

    ''' <summary>
    ''' Joins a value and its unit with one space, for example "12.50" and "km/h" give "12.50 km/h".
    ''' </summary>
    Private Function AppendHudUnit(ByVal value As String, ByVal unitText As String) As String
        ' An empty value stays empty, so a missing reading is shown without a lone unit.
        If value = "" Then Return ""
        If unitText = "" Then Return value
        Return value & " " & unitText
    End Function

End Module
