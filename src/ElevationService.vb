' Looks up ground elevation in meters for a latitude/longitude by querying one of two public web
' services, chosen by an integer provider code. GetElevationMetersAsync makes sure the shared
' HttpClient carries a User-Agent, then dispatches to the GSI or Open-Elevation fetcher. Each
' fetcher builds a query URL, sends a GET that returns once headers arrive, reads the body through
' ReadJsonResponseLimitedAsync, and parses the JSON for an elevation field. Every failure path,
' including cancellation, timeout, HTTP errors, oversized or malformed bodies and unknown
' providers, yields Double.NaN instead of an exception.
Imports System.Globalization
Imports System.Net.Http
Imports System.Text.Json

Public Module ElevationService
    ''' <summary>
    ''' Provider codes for GetElevationMetersAsync; ELEV_NONE, like any value other than 1 or 2,
    ''' makes it return NaN.
    ''' </summary>
    Public Const ELEV_NONE As Integer       = 0
    Public Const ELEV_JAPAN_GSI As Integer  = 1
    Public Const ELEV_OPEN_ELEV As Integer  = 2

    Private ReadOnly handler As New HttpClientHandler() With {
        .AutomaticDecompression = Net.DecompressionMethods.GZip Or Net.DecompressionMethods.Deflate
    }
    ''' <summary>
    ''' One client is shared by all calls; when the 10-second timeout expires the request throws an
    ''' OperationCanceledException, which the fetchers catch and turn into NaN.
    ''' </summary>
    Private ReadOnly http As New HttpClient(handler) With {.Timeout = TimeSpan.FromSeconds(10)}

    Private Function IsInJapan(lat As Double, lng As Double) As Boolean
        ' Inclusive rectangle, so 35.68, 139.77 is inside while 19.9, 130 is not.
        Return lat >= 20 AndAlso lat <= 46 AndAlso lng >= 122 AndAlso lng <= 154
    End Function

    ' Read JSON response with size limit to prevent memory exhaustion
    ' Max response size: 4 MB (elevation metadata should be much smaller)
    Private Async Function ReadJsonResponseLimitedAsync(response As HttpResponseMessage, ct As Threading.CancellationToken) As Task(Of String)
        ' An empty string is the failure signal; both callers treat it as no elevation and return
        ' NaN.
        If response Is Nothing Then Return String.Empty
        If response.Content Is Nothing Then Return String.Empty
        
        Const MAX_RESPONSE_SIZE As Long = 4 * 1024 * 1024 ' 4 MB limit
        
        ' Check content length header first (if present)
        If response.Content.Headers.ContentLength.HasValue Then
            ' Rejects early only when the server declares a length; without the header the counted
            ' read below still applies.
            If response.Content.Headers.ContentLength.Value > MAX_RESPONSE_SIZE Then
                Return String.Empty ' Reject oversized response
            End If
        End If
        
        ' Read stream with size tracking
        Using stream = Await response.Content.ReadAsStreamAsync().ConfigureAwait(False)
            Using ms = New IO.MemoryStream()
                Dim buffer(8191) As Byte ' 8KB chunks
                Dim bytesRead As Integer
                
                Do
                    bytesRead = Await stream.ReadAsync(buffer, 0, buffer.Length, ct).ConfigureAwait(False)
                    If bytesRead = 0 Then Exit Do
                    
                    ' Enforce size limit
                    If ms.Length + bytesRead > MAX_RESPONSE_SIZE Then
                        Return String.Empty ' Stop reading, response too large
                    End If
                    
                    ' The check runs before each write, so the buffer never exceeds 4,194,304
                    ' bytes: holding 4,190,208 bytes, an 8,192-byte chunk would reach 4,198,400
                    ' and the whole body is discarded rather than truncated.
                    ms.Write(buffer, 0, bytesRead)
                Loop
                
                Return Text.Encoding.UTF8.GetString(ms.ToArray())
            End Using
        End Using
    End Function

    ' ---------- Public entry ----------
    Public Async Function GetElevationMetersAsync(lat As Double, lng As Double, provider As Integer, Optional ct As Threading.CancellationToken = Nothing) As Task(Of Double)
        ' Set default user-agent once (Japanese GSI API might reject empty one sometimes)
        If Not http.DefaultRequestHeaders.Contains("User-Agent") Then
            ' Contains finds the header only after the first call adds it, so this block normally
            ' runs once; clearing first keeps a single product entry.
            http.DefaultRequestHeaders.UserAgent.Clear()
            http.DefaultRequestHeaders.UserAgent.Add(New Headers.ProductInfoHeaderValue("GpxApp", "1.0"))
        End If
        Select Case provider
            Case ELEV_JAPAN_GSI
                Return Await FetchFromGSIAsync(lat, lng, ct).ConfigureAwait(False)
            Case ELEV_OPEN_ELEV
                Return Await FetchFromOpenElevationAsync(lat, lng, ct).ConfigureAwait(False)
            Case Else
                Return Double.NaN
        End Select
    End Function

    ' ---------- Providers ----------

    Private Async Function FetchFromGSIAsync(lat As Double, lng As Double, ct As Threading.CancellationToken) As Task(Of Double)
        Try
            System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12

            ' G17 with the invariant culture keeps round-trip precision and always uses a dot, so
            ' 35.5 is never sent as 35,5 under a comma-decimal locale; this service takes
            ' longitude before latitude.
            Dim requestUrl As String = $"https://cyberjapandata2.gsi.go.jp/general/dem/scripts/getelevation.php?lon={lng.ToString("G17", CultureInfo.InvariantCulture)}&lat={lat.ToString("G17", CultureInfo.InvariantCulture)}&outtype=JSON"
            ' Disposable response to avoid socket leaks/pool exhaustion when called in a loop
            Using resp As HttpResponseMessage = Await http.GetAsync(requestUrl, HttpCompletionOption.ResponseHeadersRead, ct).ConfigureAwait(False)
                ' ResponseHeadersRead returns before the body is downloaded, which lets the
                ' limited reader stop an oversized body mid-stream.
                If Not resp.IsSuccessStatusCode Then Return Double.NaN

                Dim body As String = Await ReadJsonResponseLimitedAsync(resp, ct).ConfigureAwait(False)
                If String.IsNullOrWhiteSpace(body) Then Return Double.NaN

                Using doc As JsonDocument = JsonDocument.Parse(body)
                    Dim root As JsonElement = doc.RootElement
                    Dim elevationElt As System.Text.Json.JsonElement
                    If root.TryGetProperty("elevation", elevationElt) Then
                        Dim parsed As Double
                        ' Converting the element to text first accepts a JSON number or a numeric
                        ' string; anything else falls through to NaN.
                        If Double.TryParse(elevationElt.ToString(), NumberStyles.Float, CultureInfo.InvariantCulture, parsed) Then
                            Return parsed
                        End If
                    End If
                End Using
            End Using
        Catch ex As OperationCanceledException
            ' ignore, fall through
        Catch
            ' ignore network errors, fall through
        End Try
        Return Double.NaN
    End Function

    Private Async Function FetchFromOpenElevationAsync(lat As Double, lng As Double, ct As Threading.CancellationToken) As Task(Of Double)
        Try
            ' A single lat,lng pair is sent, the reverse of the GSI parameter order.
            Dim requestUrl As String = $"https://api.open-elevation.com/api/v1/lookup?locations={lat.ToString("G17", CultureInfo.InvariantCulture)},{lng.ToString("G17", CultureInfo.InvariantCulture)}"
            Using resp As HttpResponseMessage = Await http.GetAsync(requestUrl, HttpCompletionOption.ResponseHeadersRead, ct).ConfigureAwait(False)
                If Not resp.IsSuccessStatusCode Then
                    CM.DebOut("Open-Elevation HTTP error: " & CInt(resp.StatusCode).ToString() & " " & resp.ReasonPhrase, CM.LVL_ERR)
                    Return Double.NaN
                End If
                Dim body As String = Await ReadJsonResponseLimitedAsync(resp, ct).ConfigureAwait(False)
                If String.IsNullOrWhiteSpace(body) Then Return Double.NaN

                Using doc As JsonDocument = JsonDocument.Parse(body)
                    Dim resultsElt As JsonElement
                    If Not doc.RootElement.TryGetProperty("results", resultsElt) Then Return Double.NaN
                    If resultsElt.ValueKind <> JsonValueKind.Array Then Return Double.NaN
                    If resultsElt.GetArrayLength() <= 0 Then Return Double.NaN

                    ' Only the first result is read, since one location was requested.
                    Dim first As JsonElement = resultsElt(0)
                    Dim elevationElt As JsonElement
                    If Not first.TryGetProperty("elevation", elevationElt) Then Return Double.NaN
                    If elevationElt.ValueKind = JsonValueKind.Number Then
                        Return elevationElt.GetDouble()
                    End If
                End Using
            End Using
        Catch ex As OperationCanceledException
            ' ignore
        Catch ex As Exception
            CM.DebOut("Open-Elevation error: " & ex.Message, CM.LVL_ERR)
        End Try
        ' Reached after a swallowed exception, including JSON parse errors, or a non-numeric
        ' elevation; cancellation is not rethrown, so callers cannot tell it from a failed lookup.
        Return Double.NaN
    End Function

End Module
