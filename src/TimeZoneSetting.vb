''' <summary>
''' Turns a signed "hh:mm" offset string into a fixed-offset custom TimeZoneInfo, and falls back to
''' the local zone when the text is empty or fails to parse. ResolveTimeZoneByOffset hands the
''' trimmed text to TryParseOffset, then has FormatOffset build the zone's label.
''' </summary>
Public Module TimeZoneSetting
	Public Function ResolveTimeZoneByOffset(timezoneText As String) As TimeZoneInfo
		If String.IsNullOrEmpty(timezoneText) Then
			CM.DebOut("[TIM]empty",CM.LVL_DEBUG)
			Return TimeZoneInfo.Local
		End If
		Dim ofs As TimeSpan
		If Not TryParseOffset(timezoneText.Trim, ofs) Then
			CM.DebOut($"[TIM][{timezoneText}]Invalid TIMEZONE" , CM.LVL_DEBUG)
			Return TimeZoneInfo.Local
		End If
		' The label serves as id, display name and standard name, e.g. "UTC+09:00".
		Dim label = "UTC" & FormatOffset(ofs)
		Return TimeZoneInfo.CreateCustomTimeZone(label, ofs, label, label)
	End Function
	Public Function TryParseOffset(s As String, ByRef ofs As TimeSpan) As Boolean
		ofs = TimeSpan.Zero
		If String.IsNullOrEmpty(s) Then Return False
		Dim x = s.Trim()
		Dim sign As Integer = 1
		If x.StartsWith("+") Then
			x = x.Substring(1)
		ElseIf x.StartsWith("-") Then
			sign = -1
			x = x.Substring(1)
		End If
		Dim idx = x.IndexOf(":"c)
		If idx < 0 Then
			Return False
		End If
		Dim hStr = x.Substring(0, idx)
		Dim mStr = x.Substring(idx + 1)
		Dim h As Integer
		If Not Integer.TryParse(hStr, h) Then
			Return False
		End If
		Dim m As Integer
		If Not Integer.TryParse(mStr, m) Then
			Return False
		End If
		' Accepts hours 0 to 14, and 14 only as "14:00". A missing colon has already failed above.
		If h < 0 OrElse h > 14 Then
			Return False
		End If
		If m < 0 OrElse m > 59 Then
			Return False
		End If
		If h = 14 AndAlso m <> 0 Then
			Return False
		End If
		' The sign applies to both parts, so "-05:30" gives -5h -30m, a total of -05:30.
		ofs = New TimeSpan(h * sign, m * sign, 0)
		Return True
	End Function
	Private Function FormatOffset(ofs As TimeSpan) As String
		Dim sign = If(ofs.Ticks < 0, "-", "+")
		' Negating keeps Hours and Minutes non-negative, so zero formats as "+00:00".
		Dim t = If(ofs.Ticks < 0, ofs.Negate(), ofs)
		Return sign & t.Hours.ToString("00") & ":" & t.Minutes.ToString("00")
	End Function

End Module
