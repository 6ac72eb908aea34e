' Keeps a single photo-position marker on the map form's photoPosOverlay, drawn with a pin image
' loaded from the path in txtPinPhoto, or with a default blue marker when that image can't be
' loaded. UpdatePhotoPosMarkerByIndex resolves the list row's UID to photo metadata through
' TryResolvePhotoByUid and places the marker at the photo's GPS position, clearing the overlay
' whenever a step fails. The pin bitmap is cached in module state keyed by path, so repeated
' updates with the same path reuse one decoded bitmap until the path changes or ClearPinPhotoCache
' is called.
Imports System.IO
Imports GMap.NET.WindowsForms
Imports GMap.NET.WindowsForms.Markers

Public Module PhotoPosMarkerController

    ''' <summary>
    ''' The marker currently on photoPosOverlay, or Nothing after a clear.
    ''' </summary>
    Private photoPosMarker As GMapMarker = Nothing
    Private _pinCachePath As String = ""
    Private _pinCacheBmp As Bitmap = Nothing
    ''' <summary>
    ''' True only after a successful load; path and bitmap are valid as a pair only while this is
    ''' set.
    ''' </summary>
    Private _pinCacheReady As Boolean = False

    Public Sub ClearPinPhotoCache()
        CM.DebOut($"[MAP][PHT][PIN][CACHE][CLR][ready={_pinCacheReady}][path={_pinCachePath}]", CM.LVL_DEBUG)
        ' The bitmap is disposed only when the cache was marked ready; the fields are reset in
        ' every case.
        If _pinCacheReady AndAlso _pinCacheBmp IsNot Nothing Then
            _pinCacheBmp.Dispose()
        End If
        _pinCacheReady = False
        _pinCachePath = ""
        _pinCacheBmp = Nothing
    End Sub

    Private Function GetPinPhotoBitmapCached(path As String) As Bitmap
        If String.IsNullOrEmpty(path) Then
            CM.DebOut("[MAP][PHT][PIN][PNG][NG][reason=ImgPinPhoto is empty]", CM.LVL_DEBUG)
            Return Nothing
        End If

        ' Path comparison ignores case, so paths differing only in letter case hit the same entry.
        If _pinCacheReady AndAlso String.Compare(_pinCachePath, path, StringComparison.OrdinalIgnoreCase) = 0 AndAlso _pinCacheBmp IsNot Nothing Then
            CM.DebOut($"[MAP][PHT][PIN][CACHE][HIT][path={path}]", CM.LVL_DEBUG)
            Return _pinCacheBmp
        End If

        CM.DebOut($"[MAP][PHT][PIN][CACHE][MISS][path={path}]", CM.LVL_DEBUG)

        ' The previous bitmap is released before a new load, so a failed load leaves the cache
        ' empty rather than holding the old image.
        ClearPinPhotoCache()

        If Not File.Exists(path) Then
            CM.DebOut($"[MAP][PHT][PIN][PNG][NG][reason=File not found][path={path}]", CM.LVL_DEBUG)
            Return Nothing
        End If

        Try
            Dim bytes() As Byte = File.ReadAllBytes(path)
            If bytes Is Nothing OrElse bytes.Length = 0 Then
                CM.DebOut($"[MAP][PHT][PIN][PNG][NG][reason=ReadAllBytes empty][path={path}]", CM.LVL_DEBUG)
                Return Nothing
            End If

            ' Reading the bytes first and copying the decoded image into a new Bitmap leaves the
            ' file unlocked and the result independent of the stream, which is closed when the
            ' Using blocks end.
            Using ms As New MemoryStream(bytes)
                Using img As Image = Image.FromStream(ms)
                    _pinCacheBmp = New Bitmap(img)
                End Using
            End Using

            If _pinCacheBmp Is Nothing Then
                CM.DebOut($"[MAP][PHT][PIN][PNG][NG][reason=Bitmap is Nothing][path={path}]", CM.LVL_DEBUG)
                ClearPinPhotoCache()
                Return Nothing
            End If

            ' Path and ready flag are set only after the bitmap exists, keeping the cache
            ' consistent if decoding throws.
            _pinCachePath = path
            _pinCacheReady = True
            CM.DebOut($"[MAP][PHT][PIN][PNG][OK][w={_pinCacheBmp.Width}][h={_pinCacheBmp.Height}][path={path}]", CM.LVL_DEBUG)
            Return _pinCacheBmp

        Catch ex As Exception
            CM.DebOut($"[MAP][PHT][PIN][PNG][ERR][path={path}] {ex.Message}", CM.LVL_DEBUG)
            ClearPinPhotoCache()
            Return Nothing
        End Try
    End Function

    Public Sub ClearPhotoPosMarker(mapForm As frmMap)
        If mapForm Is Nothing Then Exit Sub
        If mapForm.photoPosOverlay Is Nothing Then Exit Sub

        CM.DebOut($"[MAP][PHT][POS][CLR][cnt={mapForm.photoPosOverlay.Markers.Count}]", CM.LVL_DEBUG)
        mapForm.photoPosOverlay.Markers.Clear()
        photoPosMarker = Nothing
        mapForm.GMC.Invalidate()
    End Sub

    ''' <summary>
    ''' Every early exit after the overlay check removes the existing marker, so a row without a
    ''' resolvable GPS photo leaves no stale pin; requireFileExists is passed on to
    ''' TryResolvePhotoByUid.
    ''' </summary>
    Public Sub UpdatePhotoPosMarkerByIndex(index As Integer, lv As ListView, mainForm As frmMain, Optional requireFileExists As Boolean = True)
        If lv Is Nothing OrElse mainForm Is Nothing OrElse mainForm.mapForm Is Nothing Then Exit Sub
        If mainForm.mapForm.photoPosOverlay Is Nothing Then Exit Sub

        CM.DebOut($"[MAP][PHT][POS][UPD][BEGIN][idx={index}][reqFile={requireFileExists}]", CM.LVL_DEBUG)

        If index < 0 OrElse index >= lv.Items.Count Then
            CM.DebOut($"[MAP][PHT][POS][RST][reason=index out of range][idx={index}][cnt={lv.Items.Count}]", CM.LVL_DEBUG)
            ClearPhotoPosMarker(mainForm.mapForm)
            Exit Sub
        End If

        Dim lvi As ListViewItem = lv.Items(index)
        If lvi Is Nothing Then
            CM.DebOut($"[MAP][PHT][POS][RST][reason=item is Nothing][idx={index}]", CM.LVL_DEBUG)
            ClearPhotoPosMarker(mainForm.mapForm)
            Exit Sub
        End If

        Dim uid As String = lvi.Name
        If String.IsNullOrEmpty(uid) Then
            CM.DebOut($"[MAP][PHT][POS][RST][reason=uid empty][idx={index}]", CM.LVL_DEBUG)
            ClearPhotoPosMarker(mainForm.mapForm)
            Exit Sub
        End If

        Dim photoIndex As Integer
        Dim photoPath As String = ""
        Dim meta As T_PHOTO_META = Nothing
        If Not TryResolvePhotoByUid(uid, photoIndex, photoPath, meta, requireFileExists) Then
            CM.DebOut($"[MAP][PHT][POS][RST][reason=TryResolvePhotoByUid NG][uid={uid}][reqFile={requireFileExists}]", CM.LVL_DEBUG)
            ClearPhotoPosMarker(mainForm.mapForm)
            Exit Sub
        End If

        If meta Is Nothing Then
            CM.DebOut($"[MAP][PHT][POS][RST][reason=meta is Nothing][uid={uid}][pidx={photoIndex}]", CM.LVL_DEBUG)
            ClearPhotoPosMarker(mainForm.mapForm)
            Exit Sub
        End If

        If Not meta.HasGps Then
            CM.DebOut($"[MAP][PHT][POS][RST][reason=meta.HasGps False][uid={uid}][pidx={photoIndex}]", CM.LVL_DEBUG)
            ClearPhotoPosMarker(mainForm.mapForm)
            Exit Sub
        End If

        ' A Nothing result is not an error here; it selects the default marker below.
        Dim pinBmp As Bitmap = GetPinPhotoBitmapCached(mainForm.mapForm.txtPinPhoto.Text)

        ' The overlay is emptied before adding, so this method leaves at most one marker on it.
        If mainForm.mapForm.photoPosOverlay.Markers.Count > 0 Then
            CM.DebOut($"[MAP][PHT][POS][REP][CLR][cnt={mainForm.mapForm.photoPosOverlay.Markers.Count}]", CM.LVL_DEBUG)
            mainForm.mapForm.photoPosOverlay.Markers.Clear()
        End If
        photoPosMarker = Nothing

        Dim pos As New GMap.NET.PointLatLng(meta.Latitude, meta.Longitude)

        Dim newMarker As GMapMarker
        If pinBmp IsNot Nothing Then
            ' For a 32 by 48 pin the offset is (-16, -48), placing the image's bottom centre on
            ' the coordinate.
            newMarker = New GMarkerGoogle(pos, pinBmp) With {
                .IsVisible = True,
                .Offset = New Point(-(pinBmp.Width \ 2), -(pinBmp.Height))   '先端を座標に合わせる
                    }
            CM.DebOut($"[MAP][PHT][POS][SET][PNG][uid={uid}][lat={meta.Latitude}][lon={meta.Longitude}]", CM.LVL_DEBUG)
        Else
            newMarker = New GMarkerGoogle(pos, GMarkerGoogleType.blue_small) With {
                .IsVisible = True
            }
            CM.DebOut($"[MAP][PHT][POS][SET][DEF][uid={uid}][lat={meta.Latitude}][lon={meta.Longitude}]", CM.LVL_DEBUG)
        End If

        ' The tooltip shows only the file-name part of meta.FilePath and appears on hover.
        If Not String.IsNullOrEmpty(meta.FilePath) Then
            newMarker.ToolTipText = Path.GetFileName(meta.FilePath)
            newMarker.ToolTipMode = MarkerTooltipMode.OnMouseOver
        End If

        mainForm.mapForm.photoPosOverlay.Markers.Add(newMarker)
        photoPosMarker = newMarker

        mainForm.mapForm.GMC.Invalidate()
        CM.DebOut($"[MAP][PHT][POS][UPD][END][uid={uid}][pidx={photoIndex}][photo={photoPath}]", CM.LVL_DEBUG)
    End Sub

End Module
