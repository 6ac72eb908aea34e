Imports System.Globalization
Imports System.Text.RegularExpressions

''' <summary>
''' Reads a latitude/longitude from a Google Maps URL or an Open Location Code (Plus Code) for
''' UrlImportModule.
''' </summary>
Public Module MapLocationParser

    Private Const NUM As String = "(-?\d{1,3}(?:\.\d+)?)"

    ''' <summary>
    ''' Accepts, in this order: the place pin "!3d{lat}!4d{lng}", the view centre "@{lat},{lng}",
    ''' and the query parameters q, query, ll, center, destination, daddr holding "{lat},{lng}".
    ''' Name is the place name of a /place/{name}/ URL, or "".
    ''' </summary>
    Public Function ParseGoogleMapsUrl(url As String) As UrlParseResult
        Dim r As New UrlParseResult()
        If String.IsNullOrWhiteSpace(url) Then Return Fail(r, "URL is empty.")
        Dim s As String = Uri.UnescapeDataString(url.Trim())

        Dim m As Match = Regex.Match(s, "!3d" & NUM & "!4d" & NUM)
        If Not m.Success Then m = Regex.Match(s, "@" & NUM & "," & NUM)
        If Not m.Success Then m = Regex.Match(s, "[?&](?:q|query|ll|center|destination|daddr)=(?:loc:)?\s*" & NUM & "\s*,\s*\+?" & NUM)
        If Not m.Success Then
            Return Fail(r, "No coordinates were found in the URL." & vbCrLf & "Use the full Google Maps URL (shortened links cannot be read).")
        End If
        If Not SetLatLng(r, m.Groups(1).Value, m.Groups(2).Value) Then Return Fail(r, "The coordinates in the URL are out of range.")

        Dim pm As Match = Regex.Match(url, "/place/([^/@?]+)")
        If pm.Success Then r.Name = Uri.UnescapeDataString(pm.Groups(1).Value.Replace("+", " ")).Trim()
        r.Ok = True
        Return r
    End Function

    Private Const OLC_ALPHABET As String = "23456789CFGHJMPQRVWX"
    Private Const OLC_SEPARATOR_POS As Integer = 8
    Private Const OLC_PAIR_LENGTH As Integer = 10

    ''' <summary>
    ''' Decodes a full Plus Code (e.g. "8Q7XMQ4F+2R") to the centre of its area; text after the
    ''' code (a locality) is ignored. A short code (fewer than 8 digits before "+") needs a
    ''' reference location and is refused.
    ''' </summary>
    Public Function ParsePlusCode(code As String) As UrlParseResult
        Dim r As New UrlParseResult()
        If String.IsNullOrWhiteSpace(code) Then Return Fail(r, "Plus Code is empty.")
        Dim c As String = code.Trim().Split({" "c, ","c}, StringSplitOptions.RemoveEmptyEntries)(0).ToUpperInvariant()

        Dim sepPos As Integer = c.IndexOf("+"c)
        If sepPos < 0 OrElse sepPos <> c.LastIndexOf("+"c) OrElse sepPos > OLC_SEPARATOR_POS OrElse sepPos Mod 2 = 1 Then
            Return Fail(r, "Invalid Plus Code: " & code)
        End If
        If sepPos < OLC_SEPARATOR_POS Then
            Return Fail(r, "Short Plus Codes are not supported." & vbCrLf & "Enter the full code (8 characters before ""+""), e.g. 8Q7XMQ4F+2R.")
        End If
        If c.Length - sepPos - 1 = 1 Then Return Fail(r, "Invalid Plus Code: " & code)

        ' Padding ("0") may only fill whole pairs before "+" and nothing may follow it.
        Dim digits As String = c.Remove(sepPos, 1)
        Dim padPos As Integer = digits.IndexOf("0"c)
        If padPos >= 0 Then
            If padPos = 0 OrElse padPos Mod 2 = 1 OrElse digits.Substring(padPos).Trim("0"c) <> "" OrElse c.Length > sepPos + 1 Then
                Return Fail(r, "Invalid Plus Code: " & code)
            End If
            digits = digits.Substring(0, padPos)
        End If
        For Each ch As Char In digits
            If OLC_ALPHABET.IndexOf(ch) < 0 Then Return Fail(r, "Invalid Plus Code: " & code)
        Next
        ' First latitude digit below 9 (180°) and first longitude digit below 18 (360°).
        If OLC_ALPHABET.IndexOf(digits(0)) > 8 OrElse OLC_ALPHABET.IndexOf(digits(1)) > 17 Then
            Return Fail(r, "Invalid Plus Code: " & code)
        End If

        ' Pairs: latitude/longitude digits of 20°, 1°, 0.05°, 0.0025°, 0.000125°.
        Dim lat As Double = -90.0, lng As Double = -180.0
        Dim latRes As Double = 400.0, lngRes As Double = 400.0
        Dim i As Integer = 0
        While i < Math.Min(digits.Length, OLC_PAIR_LENGTH)
            latRes /= 20.0 : lngRes /= 20.0
            lat += OLC_ALPHABET.IndexOf(digits(i)) * latRes
            lng += OLC_ALPHABET.IndexOf(digits(i + 1)) * lngRes
            i += 2
        End While
        ' Grid digits after the pairs: 5 rows x 4 columns each.
        While i < Math.Min(digits.Length, 15)
            latRes /= 5.0 : lngRes /= 4.0
            Dim v As Integer = OLC_ALPHABET.IndexOf(digits(i))
            lat += (v \ 4) * latRes
            lng += (v Mod 4) * lngRes
            i += 1
        End While

        r.Latitude = Math.Min(90.0, lat + latRes / 2.0)
        r.Longitude = lng + lngRes / 2.0
        r.Name = c
        r.Ok = True
        Return r
    End Function

    Private Function SetLatLng(r As UrlParseResult, latText As String, lngText As String) As Boolean
        Dim lat, lng As Double
        If Not Double.TryParse(latText, NumberStyles.Float, CultureInfo.InvariantCulture, lat) Then Return False
        If Not Double.TryParse(lngText, NumberStyles.Float, CultureInfo.InvariantCulture, lng) Then Return False
        If lat < -90.0 OrElse lat > 90.0 OrElse lng < -180.0 OrElse lng > 180.0 Then Return False
        r.Latitude = lat
        r.Longitude = lng
        Return True
    End Function

    Private Function Fail(r As UrlParseResult, msg As String) As UrlParseResult
        r.Ok = False
        r.Error = msg
        Return r
    End Function

End Module
