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
    ''' slopeMode skips the slope. The recalculation reports its progress as a load does.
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
            ' The row before startIdx heads the run, so gap, distance and speed follow from it by the
            ' same rule as a load (GpxFileIO.PostProcessDomain, without its slope pass).
            Dim headIdx As Integer = Math.Max(0, firstIdx - 1)
            Dim rows As New List(Of frmMain.T_GPX_LISTITEM)
            For i As Integer = headIdx To lastIdx
                rows.Add(GpxFileIO.CloneGpxItem(CType(lvw.Items(i).Tag, frmMain.T_GPX_LISTITEM)))
            Next
            GpxFileIO.PostProcessDomain(rows, If(firstIdx = 0, 0.0, rows(0).Distance), mainForm, SLOPE_PASS_SKIP, tgt)

            ListViewBoost.WithRedrawSuspended(lvw, Sub()
                                                       For i As Integer = firstIdx To lastIdx
                                                           Dim it As ListViewItem = lvw.Items(i)
                                                           Dim cur As frmMain.T_GPX_LISTITEM = CType(it.Tag, frmMain.T_GPX_LISTITEM)
                                                           Dim r As frmMain.T_GPX_LISTITEM = rows(i - headIdx)
                                                           If flgGap Then
                                                               cur.Gap = r.Gap
                                                               GpxSlope.SetSubItemTextIfChanged(it, LVW_DGAP, r.Gap.ToString("F2", CultureInfo.InvariantCulture))
                                                           End If
                                                           If flgDistance Then
                                                               cur.Distance = r.Distance
                                                               GpxSlope.SetSubItemTextIfChanged(it, LVW_DIST, r.Distance.ToString("F2", CultureInfo.InvariantCulture))
                                                           End If
                                                           If flgSpeed Then
                                                               cur.Speed = r.Speed
                                                               GpxSlope.SetSubItemTextIfChanged(it, LVW_SPED, r.Speed.ToString("F2", CultureInfo.InvariantCulture))
                                                           End If
                                                       Next
                                                   End Sub)
        End If

        If flgSlope AndAlso slopeMode.HasValue Then
            Dim sm As frmMain.T_SLOPEMODE = slopeMode.Value
            GpxSlope.AssignSlope(lvw, sm.idx, sm.win_siz, sm.gap, sm.distance, mainForm, tgt, -1)
        End If

        If flgHeading Then GpxFileIO.AssignHeading16(lvw, firstIdx, lastIdx, tgt)
    End Sub

End Module
