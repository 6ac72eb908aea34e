''' <summary>
''' Reads the list view's row objects back from each item's Tag.
''' </summary>
Public Module GpxViewBase
    ''' <summary>
    '''     Sub for appending GPX data from the ListView to the output list.
    ''' </summary>
    ''' <param name="lv">
    '''     ListView control containing the GPX data.
    ''' </param>
    ''' <param name="output">
    '''     List to which the GPX points will be appended.
    ''' </param>
    ''' <param name="progressStep">
    '''     Optional action to report progress.
    ''' </param>
    ''' <param name="tz">
    '''     Optional time zone information.
    ''' </param>
    Public Sub AppendFromListView(ByVal lv As System.Windows.Forms.ListView,
                                  ByVal output As System.Collections.Generic.List(Of GpxPoint),
                                  ByVal progressStep As System.Action,
                                  Optional ByVal tz As System.TimeZoneInfo = Nothing)

        'if either lv or output is nothing, just return without doing anything
        If lv Is Nothing OrElse output Is Nothing Then Return

        'if tz is nothing, use local time zone
        If tz Is Nothing Then tz = System.TimeZoneInfo.Local

        'process all items in the listview    
        For Each lvi As System.Windows.Forms.ListViewItem In lv.Items

            'get the item 
            Dim row As frmMain.T_GPX_LISTITEM = TryCast(lvi.Tag, frmMain.T_GPX_LISTITEM)

            'if the row is nothing, skip this item
            If row Is Nothing Then Continue For

            'get uid then create a GpxPoint object
            Dim uid As String = lvi.Name
            ' An item without a Name gets a new GUID (32 hex digits, "N" format) written back to
            ' the control, so later calls see the same uid.
            If String.IsNullOrEmpty(uid) Then
                uid = System.Guid.NewGuid.ToString("N")
                lvi.Name = uid
            End If

            'create a new GpxPoint object from the row data
            'note that time is converted from UTC to the specified time zone
            Dim p As New GpxPoint With {
                .Uid = uid,
                .No = CInt(Val(lvi.SubItems(LVW_NO).Text)),
                .Latitude = row.Latitude,
                .Longitude = row.Longitude,
                .Time = TimeZoneInfo.ConvertTimeFromUtc(row.TimeUtc, tz),
                .Elevation = row.Elevation,
                .Speed = row.Speed,
                .Distance = row.Distance,
                .Gap = row.Gap,
                .Slope = row.Slope,
                .Heading = row.Heading,
                .HeadingDeg = row.HeadingDeg,
                .HR = row.HR,
                .Cadence = row.Cadence,
                .Power = row.Power,
                .AirTemp = row.AirTemp,
                .Label = row.Label,
                .Description = row.Description
            }
            ' No is parsed from column 1 with Val, so non-numeric text gives 0. ConvertTimeFromUtc
            ' throws if TimeUtc has Kind Local.
            output.Add(p)

            ' Progress is reported once per added point. Items whose Tag is not a row are skipped
            ' without reporting.
            If progressStep IsNot Nothing Then progressStep()

        Next
    End Sub

    ''' <summary>
    '''     Function to get a snapshot of the current GPX data from the ListView.
    ''' </summary>
    ''' <param name="lv">
    '''     ListView control containing the GPX data.
    ''' </param>
    ''' <returns>
    '''     List of T_GPX_LISTITEM objects representing the current GPX data.
    ''' </returns>
    Public Function GetSnapshot(ByVal lv As System.Windows.Forms.ListView) As System.Collections.Generic.List(Of frmMain.T_GPX_LISTITEM)

        'if lv is nothing, return an empty list
        If lv Is Nothing Then
            ' Every call returns a new list, even when lv is Nothing.
            Return New System.Collections.Generic.List(Of frmMain.T_GPX_LISTITEM)()
        End If

        'get the number of items in the ListView
        Dim count As Integer = lv.Items.Count

        'create a list to hold the items with the initial capacity of count
        Dim resultList As New System.Collections.Generic.List(Of frmMain.T_GPX_LISTITEM)(count)

        For i As Integer = 0 To count - 1
            ' The list holds the Tag objects themselves, not copies, so changes to them also
            ' change the rows behind the list view.
            Dim item As frmMain.T_GPX_LISTITEM = TryCast(lv.Items(i).Tag, frmMain.T_GPX_LISTITEM)
            If item IsNot Nothing Then resultList.Add(item)
        Next

        Return resultList
    End Function
End Module
