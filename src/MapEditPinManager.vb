' Places the start, end and edit pins on the map form's pin overlay, creating the overlay and
' attaching it to the map control if needed. ShowEditBoundaryPins picks a source row for each pin:
' two entries of hdft for start and end, and the first selected row of lvwMap for edit.
' SetBoundaryMarkerByTag then reads coordinates from that row's Tag through TryGetPointFromMapTag.
' It creates or moves the marker when a valid point exists, and removes it by id otherwise. The
' map is repainted last.
Option Strict Off
Option Explicit On

Public Module MapEditPinManager

    ''' <summary>
    ''' Each flag limits the refresh to one pin, so a pin whose flag is False keeps its current
    ''' marker, whether present or absent, untouched.
    ''' </summary>
    Public Sub ShowEditBoundaryPins(
        ByVal mapForm As frmMap,
        Optional ByVal flgStart As Boolean = True,
        Optional ByVal flgEnd As Boolean = True,
        Optional ByVal flgEdit As Boolean = True)

        If mapForm Is Nothing Then Exit Sub
        If mapForm.GMC Is Nothing Then Exit Sub

        ' The overlay is created on first use and reused afterwards, so markers are found again by
        ' id on later calls.
        If mapForm.pinOverlay Is Nothing Then
            mapForm.pinOverlay = New GMap.NET.WindowsForms.GMapOverlay("@in")
        End If

        ' The Contains check stops a second call from adding the same overlay to the control
        ' twice.
        If Not mapForm.GMC.Overlays.Contains(mapForm.pinOverlay) Then
            mapForm.GMC.Overlays.Add(mapForm.pinOverlay)
        End If

        Dim startRow As System.Windows.Forms.ListViewItem = Nothing
        Dim endRow As System.Windows.Forms.ListViewItem = Nothing
        Dim editRow As System.Windows.Forms.ListViewItem = Nothing

        ' Each Length check must pass before that element is read, so a null or empty hdft leaves
        ' the row Nothing and the pin is removed.
        If mapForm.hdft IsNot Nothing Then
            If mapForm.hdft.Length > 0 Then startRow = mapForm.hdft(EDIT_SET_START)
            If mapForm.hdft.Length > 1 Then endRow = mapForm.hdft(EDIT_SET_END)
        End If

        ' Only the first selected row is used, so with several rows selected the edit pin follows
        ' the first one in the selection.
        editRow = GetSelectedMapRow(mapForm)

        If flgStart Then
            SetBoundaryMarkerByTag(
                mapForm.pinOverlay,
                "start",
                "Start",
                mapForm.txtPinStart.Text,
                GMap.NET.WindowsForms.Markers.GMarkerGoogleType.green,
                startRow)
        End If

        If flgEnd Then
            SetBoundaryMarkerByTag(
                mapForm.pinOverlay,
                "end",
                "End",
                mapForm.txtPinEnd.Text,
                GMap.NET.WindowsForms.Markers.GMarkerGoogleType.red,
                endRow)
        End If

        If flgEdit Then
            SetBoundaryMarkerByTag(
                mapForm.pinOverlay,
                "edit",
                "Edit",
                mapForm.txtPinEdit.Text,
                GMap.NET.WindowsForms.Markers.GMarkerGoogleType.yellow,
                editRow)
        End If

        ' Markers change without a redraw being forced, so the control is invalidated once after
        ' all three pins are handled.
        mapForm.GMC.Invalidate()
    End Sub

    ''' <summary>
    ''' Adds, moves or removes a single marker keyed by markerId; a missing row or an unusable Tag
    ''' both lead to removal, so a stale pin never stays at an old position.
    ''' </summary>
    Private Sub SetBoundaryMarkerByTag(
        ByVal overlay As GMap.NET.WindowsForms.GMapOverlay,
        ByVal markerId As String,
        ByVal tip As String,
        ByVal imagePath As String,
        ByVal fallbackType As GMap.NET.WindowsForms.Markers.GMarkerGoogleType,
        ByVal row As System.Windows.Forms.ListViewItem)

        If overlay Is Nothing Then Exit Sub
        If String.IsNullOrEmpty(markerId) Then Exit Sub

        If row Is Nothing Then
            MapMarkerManager.RemoveMarkerById(overlay, markerId)
            Exit Sub
        End If

        Dim pos As GMap.NET.PointLatLng = Nothing
        ' Rows without a valid coordinate take the same removal path as a missing row.
        If Not TryGetPointFromMapTag(row, pos) Then
            MapMarkerManager.RemoveMarkerById(overlay, markerId)
            Exit Sub
        End If

        ' The bitmap comes from the path typed in the form's text box, and fallbackType is passed
        ' along with it for SetMarkerById to use.
        Dim markerBmp As System.Drawing.Bitmap = MapMarkerManager.GetBitmapFromFile(imagePath)
        MapMarkerManager.SetMarkerById(
        overlay,
        markerId,
        pos.Lat,
        pos.Lng,
        markerBmp,
        tip,
        MapMarkerManager.ANCHOR_BOTTOM_CENTER,
        Nothing,
        True,
        fallbackType)
    End Sub

    ''' <summary>
    ''' Returns Nothing for a missing form, list or selection, which SetBoundaryMarkerByTag treats
    ''' as "remove the edit pin".
    ''' </summary>
    Private Function GetSelectedMapRow(ByVal mapForm As frmMap) As System.Windows.Forms.ListViewItem
        If mapForm Is Nothing Then Return Nothing
        If mapForm.lvwMap Is Nothing Then Return Nothing
        If mapForm.lvwMap.SelectedItems Is Nothing Then Return Nothing
        If mapForm.lvwMap.SelectedItems.Count <= 0 Then Return Nothing
        Return mapForm.lvwMap.SelectedItems(0)
    End Function

    ''' <summary>
    ''' pos is reset to the default point first, so a False result never leaves a stale coordinate
    ''' from the caller.
    ''' </summary>
    Private Function TryGetPointFromMapTag(ByVal row As System.Windows.Forms.ListViewItem, ByRef pos As GMap.NET.PointLatLng) As Boolean
        pos = Nothing
        If row Is Nothing Then Return False

        ' TryCast yields Nothing for rows whose Tag holds any other type, so such rows are
        ' rejected instead of raising an error.
        Dim item As frmMain.T_GPX_LISTITEM = TryCast(row.Tag, frmMain.T_GPX_LISTITEM)
        If item Is Nothing Then Return False
        ' NaN marks a point without coordinates; either axis being NaN rejects the row.
        If Double.IsNaN(item.Latitude) OrElse Double.IsNaN(item.Longitude) Then Return False
        pos = New GMap.NET.PointLatLng(item.Latitude, item.Longitude)
        Return True
    End Function

End Module
