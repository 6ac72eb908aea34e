Imports System.Drawing.Drawing2D
Imports System.IO

''' <summary>
''' Builds the bordered photo preview shown on the map. Results are cached, so a prefetch
''' (PhotoPreviewPrefetchModule) makes the later preview quick; callers get their own copy and
''' may dispose it.
''' </summary>
Public Module PhotoPreviewLoader

    Private Const CACHE_MAX As Integer = 32
    Private ReadOnly m_Cache As New Dictionary(Of String, Bitmap)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly m_CacheOrder As New List(Of String)

    ''' <summary>
    ''' Loads path, turns it upright by its EXIF orientation, scales it so its long edge is at most
    ''' maxWidth (never enlarges) and adds a border of borderSize pixels. An image GDI+ cannot read
    ''' (RAW) is read from its embedded preview through ExifTool, only when exifToolPath is set and
    ''' exists. Returns Nothing when no image can be had.
    ''' </summary>
    Public Function LoadPreviewBitmap(path As String, maxWidth As Integer, borderSize As Integer,
                                      borderColor As Color, exifToolPath As String) As Bitmap
        If String.IsNullOrEmpty(path) OrElse Not File.Exists(path) OrElse maxWidth <= 0 Then Return Nothing
        If borderSize < 0 Then borderSize = 0

        Dim key As String = $"{path}|{File.GetLastWriteTimeUtc(path).Ticks}|{maxWidth}|{borderSize}|{borderColor.ToArgb()}"
        SyncLock m_Cache
            Dim hit As Bitmap = Nothing
            If m_Cache.TryGetValue(key, hit) Then Return New Bitmap(hit)
        End SyncLock

        Dim src As Image = LoadSourceImage(path, exifToolPath)
        If src Is Nothing Then Return Nothing

        Dim bmp As Bitmap
        Try
            ApplyExifOrientation(src)
            Dim scale As Double = Math.Min(1.0, maxWidth / CDbl(Math.Max(src.Width, src.Height)))
            Dim w As Integer = Math.Max(1, CInt(Math.Round(src.Width * scale)))
            Dim h As Integer = Math.Max(1, CInt(Math.Round(src.Height * scale)))
            bmp = New Bitmap(w + borderSize * 2, h + borderSize * 2)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(borderColor)
                g.InterpolationMode = InterpolationMode.HighQualityBicubic
                g.DrawImage(src, borderSize, borderSize, w, h)
            End Using
        Catch ex As Exception
            CM.DebOut($"[PHT][PRV][ERR][{path}][{ex.Message}]", 1 << 30)
            Return Nothing
        Finally
            src.Dispose()
        End Try

        SyncLock m_Cache
            If Not m_Cache.ContainsKey(key) Then
                m_Cache(key) = bmp
                m_CacheOrder.Add(key)
                If m_CacheOrder.Count > CACHE_MAX Then
                    m_Cache(m_CacheOrder(0)).Dispose()
                    m_Cache.Remove(m_CacheOrder(0))
                    m_CacheOrder.RemoveAt(0)
                End If
            End If
            Return New Bitmap(m_Cache(key))
        End SyncLock
    End Function

    ''' <summary>
    ''' The image read into memory (the file is not kept open), or Nothing.
    ''' </summary>
    Private Function LoadSourceImage(path As String, exifToolPath As String) As Image
        Try
            Return Image.FromStream(New MemoryStream(File.ReadAllBytes(path)))
        Catch ex As Exception
            CM.DebOut($"[PHT][PRV][GDI][NG][{path}][{ex.Message}]", 1 << 30)
        End Try

        If String.IsNullOrEmpty(exifToolPath) OrElse Not File.Exists(exifToolPath) Then Return Nothing
        ' RAW files carry a JPEG preview; the larger tags are tried first.
        For Each tag As String In {"PreviewImage", "JpgFromRaw", "ThumbnailImage"}
            Try
                Dim psi As New ProcessStartInfo With {
                    .FileName = exifToolPath,
                    .Arguments = $"-b -{tag} ""{path}""",
                    .UseShellExecute = False,
                    .RedirectStandardOutput = True,
                    .CreateNoWindow = True
                }
                Using p As Process = Process.Start(psi), ms As New MemoryStream()
                    p.StandardOutput.BaseStream.CopyTo(ms)
                    p.WaitForExit(Globals.EXIFTOOL_BATCH_TIMEOUT_MS)
                    If ms.Length > 0 Then
                        ms.Position = 0
                        Return Image.FromStream(New MemoryStream(ms.ToArray()))
                    End If
                End Using
            Catch ex As Exception
                CM.DebOut($"[PHT][PRV][EXF][NG][{tag}][{path}][{ex.Message}]", 1 << 30)
            End Try
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' EXIF tag 0x0112 (orientation 1-8) to the matching rotation/flip.
    ''' </summary>
    Private Sub ApplyExifOrientation(img As Image)
        Const EXIF_ORIENTATION As Integer = &H112
        If Not img.PropertyIdList.Contains(EXIF_ORIENTATION) Then Exit Sub
        Dim v() As Byte = img.GetPropertyItem(EXIF_ORIENTATION).Value
        If v Is Nothing OrElse v.Length = 0 Then Exit Sub
        Select Case v(0)
            Case 2 : img.RotateFlip(RotateFlipType.RotateNoneFlipX)
            Case 3 : img.RotateFlip(RotateFlipType.Rotate180FlipNone)
            Case 4 : img.RotateFlip(RotateFlipType.Rotate180FlipX)
            Case 5 : img.RotateFlip(RotateFlipType.Rotate90FlipX)
            Case 6 : img.RotateFlip(RotateFlipType.Rotate90FlipNone)
            Case 7 : img.RotateFlip(RotateFlipType.Rotate270FlipX)
            Case 8 : img.RotateFlip(RotateFlipType.Rotate270FlipNone)
        End Select
    End Sub

End Module
