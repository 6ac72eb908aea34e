''' <summary>
''' Walks the first photos of a list in order, loading each preview bitmap through
''' PhotoPreviewLoader and disposing it at once. It runs a begin/update/end progress sequence on the
''' "MAIN" channel and pumps UI messages after each item.
''' </summary>
Public Module PhotoPreviewPrefetchModule

    ''' <summary>
    ''' <paramref name="count"/>: -1 = all (capped). 0 = off. Positive = first N by list order (capped).
    ''' </summary>
    Public Sub PrefetchPhotoPreviewsAfterLink(photos As List(Of T_PHOTO_META), longEdge As Integer, count As Integer,
                                               borderWidth As Integer, borderColor As Color,
                                               exifToolFullPath As String)

        ' A null or empty list, or a non-positive edge size, returns before any progress is
        ' started.
        If photos Is Nothing OrElse photos.Count = 0 OrElse longEdge <= 0 Then
            Exit Sub
        End If

        Dim lastIdx As Integer
        ' The index is capped at 15, so at most 16 photos are handled. With 40 photos, count 5
        ' gives lastIdx 4 and count -1 gives 15.
        If count < 0 Then
            lastIdx = Math.Min(photos.Count - 1, 15)
        ElseIf count = 0 Then
            Exit Sub
        Else
            lastIdx = Math.Min(photos.Count - 1, Math.Min(count - 1, 15))
        End If

        Dim stopAfter As Integer = lastIdx + 1
        If stopAfter <= 0 Then Exit Sub

        Const prgText As String = "Preloading Photo Cache"
        ProgressHub.PROGRESS_BEGIN(prgText, False, "MAIN", False)

        For i As Integer = 0 To lastIdx
            Dim p As T_PHOTO_META = photos(i)
            Dim path As String = ""
            If p IsNot Nothing Then path = p.FilePath
            ' The percentage is relative to the items handled: i=2 with stopAfter 4 gives 75.
            Dim pct As Integer = CInt(((i + 1) * 100.0) / stopAfter)

            ' Entries with no path or a missing file still report progress, so the bar still
            ' reaches 100.
            If String.IsNullOrEmpty(path) OrElse Not IO.File.Exists(path) Then
                ProgressHub.PROGRESS_UPDATE(pct, prgText, False, "MAIN", False)
                Application.DoEvents()
                Continue For
            End If

            Dim bmp As Bitmap = PhotoPreviewLoader.LoadPreviewBitmap(path, longEdge, borderWidth, borderColor, exifToolFullPath)
            ' Only the load itself matters here, since the returned bitmap is released straight
            ' away.
            If bmp IsNot Nothing Then
                bmp.Dispose()
            End If

            ProgressHub.PROGRESS_UPDATE(pct, prgText, False, "MAIN", False)
            Application.DoEvents()
        Next

        ProgressHub.PROGRESS_END(prgText, False, "MAIN", False)

    End Sub

End Module
