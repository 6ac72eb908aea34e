' Shows a scaled preview image of the photo linked to a list row as a marker on the map form's
' photoOverlay, and builds the text for its tooltip. The module holds the current preview marker
' and its bitmap; a new preview replaces both and disposes the old bitmap, HidePhotoPreview only
' makes the marker invisible, and ClearPhotoPreview removes it and frees the bitmap. PhotoVisible
' sets a flag that makes ShowPhotoPreviewOnMap return False without drawing while it is off.
' OpenStreetViewFromLinkedPhoto uses the same UID-to-metadata lookup to open a browser at the
' photo's position and heading.
Imports GMap.NET.WindowsForms
Imports GMap.NET.WindowsForms.Markers

Public Module PhotoPreviewController

    Private _PhotoVisible As Boolean = True        '地図上のプレビュー写真表示フラグ

    ''' <summary>
    ''' The preview is hidden at once only when display is turned off and PhotoGpxModule.isPhotoLink
    ''' returns True; turning it on draws nothing until the next ShowPhotoPreviewOnMap call.
    ''' </summary>
    Public Sub PhotoVisible(flg As Boolean, frm As frmMap)
        _PhotoVisible = flg
        If (PhotoGpxModule.isPhotoLink("Photo link is not set.") = True) AndAlso (flg = False) Then HidePhotoPreview(frm)
    End Sub

    Private photoPreviewMarker As GMapMarker = Nothing
    ''' <summary>
    ''' Owned by this module once placed on a marker; disposed when replaced or cleared.
    ''' </summary>
    Private photoPreviewBitmap As Bitmap = Nothing

    Public Sub HidePhotoPreview(mapForm As frmMap)
        If mapForm Is Nothing Then Exit Sub
        If photoPreviewMarker Is Nothing = False AndAlso PhotoGpxModule.isPhotoLink("Photo link is not set.") Then
            photoPreviewMarker.IsVisible = False
            mapForm.GMC.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when a marker has been added; each failure hides any existing preview and
    ''' returns False.
    ''' </summary>
    Public Function ShowPhotoPreviewOnMap(index As Integer, lv As ListView, mainForm As frmMain, exifToolFullPath As String) As Boolean
        If lv Is Nothing Then Return False
        If mainForm.mapForm Is Nothing Then Return False
        If _PhotoVisible = False Then Return False

        If index < 0 OrElse index >= lv.Items.Count Then
            HidePhotoPreview(mainForm.mapForm)
            Return False
        End If
        Dim lvi As ListViewItem = lv.Items(index)
        If lvi Is Nothing Then

            HidePhotoPreview(mainForm.mapForm)
            Return False
        End If

        Dim uid As String = lvi.Name
        If String.IsNullOrEmpty(uid) Then
            HidePhotoPreview(mainForm.mapForm)
            Return False
        End If

        Dim photoIndex As Integer
        Dim photoPath As String = ""
        Dim meta As T_PHOTO_META = Nothing
        ' Unlike the tooltip lookup, this requires the photo file to exist, since the image itself
        ' is loaded from it.
        If Not TryResolvePhotoByUid(uid, photoIndex, photoPath, meta, True) Then
            HidePhotoPreview(mainForm.mapForm)
            Return False
        End If

        PhotoGpxModule.DebOutPhotoMetaFullByUid(uid)

        Dim bmp As Bitmap = Nothing

        Try
            bmp = PhotoPreviewLoader.LoadPreviewBitmap(photoPath, Globals.PreViewParam.MaxWidth, Globals.PreViewParam.BorderSize, Globals.PreViewParam.BorderColor, exifToolFullPath)
            If bmp Is Nothing Then
                HidePhotoPreview(mainForm.mapForm)
                Return False
            End If

            ' The marker position comes from the row's latitude and longitude columns, not from
            ' the photo metadata; text that CDbl can't convert throws and is handled by the Catch
            ' below.
            Dim lat As Double = CDbl(lvi.SubItems(Globals.LVW_LATI).Text)
            Dim lon As Double = CDbl(lvi.SubItems(Globals.LVW_LONG).Text)

            If mainForm.mapForm.photoOverlay.Markers.Count > 0 Then
                mainForm.mapForm.photoOverlay.Markers.Clear()
            End If
            photoPreviewMarker = Nothing

            ' Freed only after the old marker has been removed from the overlay.
            If photoPreviewBitmap IsNot Nothing Then
                photoPreviewBitmap.Dispose()
                photoPreviewBitmap = Nothing
            End If

            Dim m As New GMarkerGoogle(New GMap.NET.PointLatLng(lat, lon), bmp)
            ' A Y offset of minus the bitmap height puts the image's bottom edge at the
            ' coordinate; a 200-pixel-high preview is shifted up 200 pixels.
            m.Offset = New Point(Globals.PreViewParam.OffsetX, -bmp.Height)
            m.IsVisible = True

            Dim newTip As String = BuildPhotoToolTipTextByUid(uid)
            If Not newTip = "" Then
                m.ToolTipText = newTip
                m.ToolTipMode = MarkerTooltipMode.OnMouseOver
            End If

            mainForm.mapForm.photoOverlay.Markers.Add(m)

            photoPreviewMarker = m
            photoPreviewBitmap = bmp
            ' Clearing the local hands ownership to the module field, so the Finally block doesn't
            ' dispose the bitmap now shown on the map.
            bmp = Nothing

            mainForm.mapForm.GMC.Invalidate()
            Return True

        Catch ex As Exception
            HidePhotoPreview(mainForm.mapForm)
            Return False

        Finally
            ' Disposes a loaded bitmap only on paths that never reached the hand-off above.
            If bmp IsNot Nothing Then bmp.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' With shoot time and GPS but no heading the text has four lines: Time, Lat, Lon and Head :
    ''' (not available); the Head line is always added, so the result is empty only when the UID
    ''' doesn't resolve to metadata.
    ''' </summary>
    Public Function BuildPhotoToolTipTextByUid(uid As String) As String
        If String.IsNullOrEmpty(uid) Then Return String.Empty

        Dim photoIndex As Integer
        Dim photoPath As String = ""
        Dim meta As T_PHOTO_META = Nothing

        ' The file need not exist here, since only metadata is read.
        If Not TryResolvePhotoByUid(uid, photoIndex, photoPath, meta, False) Then Return String.Empty
        If meta Is Nothing Then Return String.Empty

        Dim sbText As String = ""
        If meta.HasShootTime Then sbText &= "Time : " & meta.ShootTimeLocal.ToString("yyyy-MM-dd HH:mm:ss.fff")
        If meta.HasGps Then
            If Not sbText = "" Then sbText &= vbCrLf
            sbText &= "Lat  : " & meta.Latitude.ToString("F10")
            sbText &= vbCrLf & "Lon  : " & meta.Longitude.ToString("F10")
        End If
        If meta.HasHeading Then
            If Not sbText = "" Then sbText &= vbCrLf
            sbText &= "Head : " & meta.HeadingDeg.ToString("F1") & "° (" & GpxFileIO.DegreesTo16Wind(meta.HeadingDeg) & ")"
        Else
            If Not sbText = "" Then sbText &= vbCrLf
            sbText &= "Head : (not available)"
        End If

        Return sbText
    End Function

    Public Sub ClearPhotoPreview(mapForm As frmMap)
        If mapForm Is Nothing Then Exit Sub

        mapForm.photoOverlay.Markers.Clear()
        photoPreviewMarker = Nothing

        If photoPreviewBitmap IsNot Nothing Then
            photoPreviewBitmap.Dispose()
            photoPreviewBitmap = Nothing
        End If

        mapForm.GMC.Invalidate()
    End Sub

    Public Sub OpenStreetViewFromLinkedPhoto(lvw As ListView, mainForm As frmMain)
        If lvw Is Nothing OrElse mainForm Is Nothing Then Exit Sub

        If lvw.SelectedItems.Count = 0 Then
            CM.ErrMsg("No GPX point is selected.", "")
            Exit Sub
        End If

        ' Only the first selected row is used when several are selected.
        Dim uid As String = lvw.SelectedItems(0).Name
        If String.IsNullOrEmpty(uid) Then
            CM.ErrMsg("Selected item has no UID.", "")
            Exit Sub
        End If

        Dim photoIndex As Integer
        Dim photoPath As String = ""
        Dim meta As T_PHOTO_META = Nothing

        If Not TryResolvePhotoByUid(uid, photoIndex, photoPath, meta, False) Then
            CM.ErrMsg("No photo is linked to the selected GPX point.", "")
            Exit Sub
        End If

        If meta Is Nothing Then
            CM.ErrMsg("Photo metadata is not available.", "")
            Exit Sub
        End If

        If meta.HasGps = False Then
            CM.ErrMsg("This photo does not contain GPS information.", "")
            Exit Sub
        End If

        ' Both GPS and heading are required because the Street View URL is built from position and
        ' direction.
        If meta.HasHeading = False Then
            CM.ErrMsg("This photo does not contain heading information.", "")
            Exit Sub
        End If

        Dim streetViewUrl As String =
        mainForm.walkForm.BuildStreetViewUrl(meta.Latitude, meta.Longitude, meta.HeadingDeg, -10.0, 90.0)

        ExternalBrowserModule.OpenInDefaultBrowser(streetViewUrl)
    End Sub

End Module
