Imports System.Globalization

''' <summary>
''' Recomputes the derived columns of a GPX list view after rows were removed or rebuilt.
''' </summary>
Public Module GpxListViewCalc

    ''' <summary>
    ''' The flags follow the column order: No, Speed, Distance, Gap, Slope, Heading. Rows startIdx to
    ''' endIdx (-1 = last) are recomputed from their Tags in the same way a load does (gap from the
    ''' previous point, distance continuing from the previous row, speed from gap and time step);
    ''' slope runs over the whole list with slopeMode, heading through AssignHeading16. A Nothing
    ''' slopeMode skips the slope. noProgress True shows no progress.
    ''' </summary>
    Public Sub RecalcGpxListView(lvw As ListView, startIdx As Integer, endIdx As Integer,
                                 flgNo As Boolean, flgSpeed As Boolean, flgDistance As Boolean,
                                 flgGap As Boolean, flgSlope As Boolean, flgHeading As Boolean,
                                 slopeMode As frmMain.T_SLOPEMODE?, mainForm As frmMain,
                                 tgt As String, noProgress As Boolean)
        If lvw Is Nothing OrElse lvw.Items.Count = 0 Then Exit Sub
        Dim lastIdx As Integer = If(endIdx = -1, lvw.Items.Count - 1, Math.Min(endIdx, lvw.Items.Count - 1))
        Dim firstIdx As Integer = Math.Max(0, startIdx)
        If firstIdx > lastIdx Then Exit Sub

        If flgNo Then GpxListViewRegister.RenumberNoColumn(lvw)

        If flgSpeed OrElse flgDistance OrElse flgGap Then
            Dim prgText As String = "Recalculating GPX List"
            ProgressHub.PROGRESS_BEGIN(prgText, False, tgt, noProgress)
            ListViewBoost.WithRedrawSuspended(lvw, Sub()
                                                       For i As Integer = firstIdx To lastIdx
                                                           Dim it As ListViewItem = lvw.Items(i)
                                                           Dim cur As frmMain.T_GPX_LISTITEM = TryCast(it.Tag, frmMain.T_GPX_LISTITEM)
                                                           Dim prev As frmMain.T_GPX_LISTITEM = If(i > 0, TryCast(lvw.Items(i - 1).Tag, frmMain.T_GPX_LISTITEM), Nothing)
                                                           If cur Is Nothing Then Continue For
                                                           Dim gap As Double = 0.0
                                                           Dim speedKmH As Double = 0.0
                                                           If prev IsNot Nothing Then
                                                               gap = GeoDistance.GetDistanceMeters(prev.Latitude, prev.Longitude, cur.Latitude, cur.Longitude)
                                                               ' Same rule as a load: speed stays 0 without both times or a positive step.
                                                               If cur.TimeUtc <> DateTime.MinValue AndAlso prev.TimeUtc <> DateTime.MinValue Then
                                                                   Dim sec As Double = (cur.TimeUtc - prev.TimeUtc).TotalSeconds
                                                                   If sec > 0.0 Then speedKmH = gap / 1000.0 / (sec / 3600.0)
                                                               End If
                                                           End If
                                                           If flgGap Then
                                                               cur.Gap = gap
                                                               GpxSlope.SetSubItemTextIfChanged(it, LVW_DGAP, gap.ToString("F2", CultureInfo.InvariantCulture))
                                                           End If
                                                           If flgDistance Then
                                                               cur.Distance = If(prev IsNot Nothing, prev.Distance + gap, 0.0)
                                                               GpxSlope.SetSubItemTextIfChanged(it, LVW_DIST, cur.Distance.ToString("F2", CultureInfo.InvariantCulture))
                                                           End If
                                                           If flgSpeed Then
                                                               cur.Speed = speedKmH
                                                               GpxSlope.SetSubItemTextIfChanged(it, LVW_SPED, speedKmH.ToString("F2", CultureInfo.InvariantCulture))
                                                           End If
                                                           ProgressHub.PROGRESS_UPDATEEX(i - firstIdx + 1, lastIdx - firstIdx + 1, prgText, 5, False, tgt, noProgress, 100)
                                                       Next
                                                   End Sub)
            ProgressHub.PROGRESS_END(prgText, False, tgt, noProgress)
        End If

        If flgSlope AndAlso slopeMode.HasValue Then
            Dim sm As frmMain.T_SLOPEMODE = slopeMode.Value
            GpxSlope.AssignSlope(lvw, sm.idx, sm.win_siz, sm.gap, sm.distance, mainForm, tgt, -1)
        End If

        If flgHeading Then GpxFileIO.AssignHeading16(lvw, firstIdx, lastIdx, tgt)
    End Sub

End Module
