''' <summary>
''' Fetches terrain elevation for the coordinates stored on ListView rows and writes it both into
''' the row's tag object and into the elevation column. The public entry points first rebuild row
''' tags from the ListView through MapTagManualBridge, then hand each row to the core updater, which
''' asks ElevationService through a wrapper that turns any exception into no value. The whole-list
''' pass handles rows in order, reports progress through ProgressHub and stops before the next row
''' once cancellation is requested.
''' </summary>
Friend Module ElevationUpdater

    ''' <summary>
    ''' Ricostruisce i Tag delle righe a partire dal ListView (se contiene elementi).
    ''' </summary>
    Private Sub EnsureTagsFromLvw(lvw As ListView)
        ' A missing or empty list is skipped, so the bridge is only called when there are rows to
        ' tag.
        If lvw Is Nothing Then Exit Sub
        If lvw.Items.Count = 0 Then Exit Sub

        MapTagManualBridge.BuildRowTagsFromLvw(lvw)
    End Sub

    Public Async Function UpdateElevationCoreAsync(
    lvw As System.Windows.Forms.ListView,
    rowIndex As Integer,
    provider As Integer,
    ct As Threading.CancellationToken
) As Task(Of Boolean)

        If lvw Is Nothing Then Return False
        If ct.IsCancellationRequested Then Return False

        ' Out-of-range indexes fail quietly; for example, index 10 on a 10-item list returns
        ' False.
        If rowIndex < 0 OrElse rowIndex >= lvw.Items.Count Then Return False

        Dim lvi As ListViewItem = lvw.Items(rowIndex)

        ' The core needs a row tag of type T_GPX_LISTITEM for its coordinates and rebuilds nothing
        ' itself, so callers must build the tags first.
        Dim rowObj = TryCast(lvi.Tag, frmMain.T_GPX_LISTITEM)
        If rowObj Is Nothing Then
            ' INTENZIONALMENTE BLOCCANTE:
            ' il core non ricostruisce semantica
            Return False
        End If

        ' === PROVIDER ===
        Dim elevMeters As Double? =
        Await TryGetElevationAsync(
            rowObj.Latitude,
            rowObj.Longitude,
            provider,
            ct
        )

        ' Checked again after the await so that a lookup cancelled mid-flight never writes into
        ' the row.
        If ct.IsCancellationRequested Then Return False
        If (Not elevMeters.HasValue) Then Return False

        Dim value As Double = elevMeters.Value
        ' NaN or infinite values are rejected, so neither the tag nor the column ever holds them.
        If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then
            Return False
        End If

        ' === COMMIT AUTORITATIVO ===

        ' --- SINGLE SOURCE OF TRUTH ---
        rowObj.Elevation = value

        ' --- FORMAT UI ---
        Dim fmt$ =
            If(String.IsNullOrEmpty("F2"),
               "F2", "F2")

        ' --- COLUMN PROJECTION (index 5 = Elevation) ---
        If lvi.SubItems.Count > LVW_ELEV Then
            ' The tag is updated even when this subitem is missing. The text uses two decimals and
            ' invariant culture, so 123.456 shows as "123.46" with a dot.
            lvi.SubItems(LVW_ELEV).Text =
            value.ToString(fmt, System.Globalization.CultureInfo.InvariantCulture)
        End If

        Return True
    End Function

    Public Async Function UpdateElevationAtIndexAsync(
    lvw As System.Windows.Forms.ListView,
    rowIndex As Integer,
    provider As Integer,
    Optional ct As Threading.CancellationToken = Nothing
) As Task(Of Boolean)

        If lvw Is Nothing Then Return False

        ' Tags are rebuilt first because the core returns False for any row without one.
        EnsureTagsFromLvw(lvw)

        Return Await UpdateElevationCoreAsync(
        lvw,
        rowIndex,
        provider,
        ct
    )

    End Function

    Public Async Function GetElevationListView(
    lvw As ListView,
    provider As Integer,
    ct As Threading.CancellationToken
) As Task

        If lvw Is Nothing OrElse lvw.Items.Count = 0 Then Exit Function

        ' --- EnsureTagsExternalCRS ---
        EnsureTagsFromLvw(lvw)

        Dim prgText$ = "Getting Elevation Data"

        Dim doneStep% = 0
        Dim totStep% = lvw.Items.Count

        ProgressHub.PROGRESS_BEGIN(prgText, False, "MAP", False)

        ' Rows are awaited one at a time. A row that fails still advances the progress count, so
        ' the bar reaches the total.
        For ndx = 0 To totStep - 1

            If ct.IsCancellationRequested Then Exit For

            ' === GUARD FINALE + UI SYNC ===
            Dim res =
            Await UpdateElevationCoreAsync(lvw, ndx, provider, ct)

            CM.DebOut(String.Format("[ELV][GET][MODE:{0}][IDX:{1}][OK:{2}]", provider, ndx, res), CM.LVL_INFO)

            doneStep += 1

            ProgressHub.PROGRESS_UPDATEEX(
            doneStep,
            totStep,
            $"{prgText} ({doneStep}/{totStep})",
            1, False, "MAP", False, 100)

            ' Pending window messages are processed between rows so that the progress display
            ' repaints during the pass.
            Application.DoEvents()

        Next

        ' Reached both after a cancelled loop and after a complete one, so progress is always
        ' closed.
        ProgressHub.PROGRESS_END(prgText, False, "MAP", False)

    End Function

    Public Async Function RecalcElevationByRowIndex(
    lvw As ListView,
    rowIndex As Integer,
    provider As Integer,
    Optional ct As Threading.CancellationToken = Nothing
) As Task

        If lvw Is Nothing OrElse lvw.Items.Count = 0 Then Exit Function

        ' === SINGLE ITEM ===
        If rowIndex >= 0 Then
            EnsureTagsFromLvw(lvw)
            Await UpdateElevationCoreAsync(lvw, rowIndex, provider, ct)
            Exit Function
        End If

        ' === LISTVIEW ===
        Await GetElevationListView(lvw, provider, ct)

    End Function

    Public Async Function TryGetElevationAsync(
    lat As Double,
    lng As Double,
    provider As Integer,
    Optional ct As Threading.CancellationToken = Nothing
) As Task(Of Double?)

        ' Any exception, including one from cancellation, becomes Nothing, so callers see a
        ' missing value instead of an error.
        Try
            ' ATTENZIONE:
            ' se questa chiamata è remota NON può essere sincrona
            Return Await ElevationService.GetElevationMetersAsync(lat, lng, provider, ct)

        Catch
            Return Nothing
        End Try

    End Function

End Module
