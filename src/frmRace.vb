''' <summary>
''' Resamples the main form's GPX list onto a fixed time grid and shows the result in a list view
''' hosted inside pnlBack. The constructor stores the main form, adds one list view unit with the
''' main form's columns, and prepares the start latitude and longitude spinners and the 16-direction
''' heading box. InzRace then fills that unit from MainForm.lvwGpx and shows the form.
''' SetRaceParamStart loads the start controls from strings. The panel helpers keep every panel but
''' the last docked to the top at a fixed height, and the last one fills the rest.
''' </summary>
Public Class frmRace
    Public MainForm As frmMain
    ''' <summary>
    ''' List views in the order their panels were added; indices returned by AddListViewPanelUnit
    ''' point into this list.
    ''' </summary>
    Public lvwUnits As New List(Of ListView)
    ''' <summary>
    ''' Index in lvwUnits of the unit that receives the resampled rows, set once by SetupListView.
    ''' </summary>
    Public IDX_MY_GPX As Integer
    Public Sub New(main As frmMain)
        ' この呼び出しはデザイナーで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。

        Me.AutoScaleMode = AutoScaleMode.Dpi

        ' MainForm must be assigned before SetupForm, because SetupListView calls
        ' MainForm.SetupListViewColumns.
        MainForm = main
        SetupForm()
    End Sub
    Private Sub SetupForm()
        ' --- run settings (one-way)
        pnlBack.Dock = DockStyle.Fill

        SetupListView()
        SetUpatLon(nudStartLat, nudStartLon)
        SetupHeading(cmbStartHeading)

    End Sub
    Private Sub SetupListView()
        IDX_MY_GPX = AddListViewPanelUnit(pnlBack, lvwUnits, "Unit")
        ' These columns decide dst.Columns.Count, which later sets how many subitems each
        ' resampled row is padded to.
        MainForm.SetupListViewColumns(lvwUnits(IDX_MY_GPX))
    End Sub
    Public Sub SetupHeading(cmb As ComboBox)
        If cmb Is Nothing Then Return

        cmb.Items.Clear()
        cmb.Items.AddRange(CursorPinManager.DIR_LABELS_16)
        cmb.SelectedIndex = 0
    End Sub
    Private Sub SetUpatLon(nudLat As NumericUpDown, nudLon As NumericUpDown)
        nudLat.Minimum = -90
        nudLat.Maximum = 90
        ' "F10".Substring(1) gives "10", which is implicitly converted to the integer 10, so the
        ' spinner shows ten decimals.
        nudLat.DecimalPlaces = "F10".Substring(1)
        ' The step is one unit in the last shown place: 1 / 10^10 = 0.0000000001.
        nudLat.Increment = 1D / (10 ^ nudLat.DecimalPlaces)

        nudLon.Minimum = -180
        nudLon.Maximum = 180
        nudLon.DecimalPlaces = "F10".Substring(1)
        nudLon.Increment = 1D / (10 ^ nudLon.DecimalPlaces)
    End Sub

    Private Sub frmRace_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub
    Private Sub frmRace_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
    End Sub
    Public Sub InzRace(intervalSec As Integer)

        ' Rebuilds the unit from the main form's GPX list before the form is shown.
        NormalizeLvwToResolutionZOH(MainForm.lvwGpx, lvwUnits(IDX_MY_GPX), intervalSec)

        Me.Show()
    End Sub
    ''' <summary>
    ''' Zero-order hold: each tick from the first to the last source time takes its values from the
    ''' latest source row whose time is at or before the tick. Example: source rows at 10:00:00 and
    ''' 10:00:07 with a 5-second interval give ticks 10:00:00 and 10:00:05, both taken from row 0.
    ''' The next tick, 10:00:10, is past t1, so the loop stops.
    ''' </summary>
    Public Sub NormalizeLvwToResolutionZOH(src As ListView, dst As ListView, intervalSec As Integer, Optional roundToSecond As Boolean = True)
        If src Is Nothing OrElse src.Items.Count = 0 OrElse dst Is Nothing Then Return
        ' A zero or negative step would never advance tCur, so it is forced to one second.
        If intervalSec <= 0 Then intervalSec = 1

        Dim t0 As DateTime
        ' If the first row has no parsable time, the method returns before dst is cleared, so dst
        ' keeps its old rows.
        If src.Columns.Count <= Globals.LVW_TIME OrElse Not DateTime.TryParse(src.Items(0).SubItems(Globals.LVW_TIME).Text, t0) Then
            Return
        End If
        Dim t1 As DateTime
        ' An unparsable last time collapses the range to a single tick.
        If Not DateTime.TryParse(src.Items(src.Items.Count - 1).SubItems(Globals.LVW_TIME).Text, t1) Then t1 = t0

        ' Ensure t0 <= t1 (defensive)
        If t1 < t0 Then
            Dim tw = t0 : t0 = t1 : t1 = tw
        End If

        If roundToSecond Then
            ' Truncates to whole seconds so that the ticks fall on exact seconds.
            t0 = New DateTime(t0.Year, t0.Month, t0.Day, t0.Hour, t0.Minute, t0.Second, 0)
            t1 = New DateTime(t1.Year, t1.Month, t1.Day, t1.Hour, t1.Minute, t1.Second, 0)
        End If

        dst.BeginUpdate()
        dst.Items.Clear()

        Dim srcIdx As Integer = 0
        Dim tCur As DateTime = t0
        Dim outIdx As Integer = 0
        Dim prevLat As Double = 0.0R, prevLon As Double = 0.0R, cumDist As Double = 0.0R
        Dim hasPrev As Boolean = False
        Dim prevHead As String = String.Empty

        Do While tCur <= t1
            ' advance pointer so src[srcIdx].Time <= tCur < src[srcIdx+1].Time
            While srcIdx + 1 < src.Items.Count AndAlso SafeParseDate(src.Items(srcIdx + 1).SubItems(Globals.LVW_TIME).Text) <= tCur
                srcIdx += 1
            End While

            Dim it = src.Items(srcIdx)
            ' An unparsable coordinate repeats the previous output value. Before the first output
            ' row it falls back to 0.
            Dim lat As Double = If(hasPrev, prevLat, 0.0R)
            Dim lon As Double = If(hasPrev, prevLon, 0.0R)
            Dim elev As Double = 0.0R
            Dim spd As Double = 0.0R
            Dim slope As Double = 0.0R
            Dim gap As Double = 0.0R
            Dim head As String = prevHead

            TryParseDoubleSoft(GetSubText(it, Globals.LVW_LATI), lat, lat)
            TryParseDoubleSoft(GetSubText(it, Globals.LVW_LONG), lon, lon)
            TryParseDoubleSoft(GetSubText(it, Globals.LVW_ELEV), elev, 0.0R)
            TryParseDoubleSoft(GetSubText(it, Globals.LVW_SPED), spd, 0.0R)
            If Globals.LVW_SLOP < it.SubItems.Count Then TryParseDoubleSoft(GetSubText(it, Globals.LVW_SLOP), slope, 0.0R)
            If Globals.LVW_DGAP < it.SubItems.Count Then TryParseDoubleSoft(GetSubText(it, Globals.LVW_DGAP), gap, 0.0R)
            ' head: optional
            If Globals.LVW_HEAD < it.SubItems.Count Then
                Dim s = GetSubText(it, Globals.LVW_HEAD)
                If Not String.IsNullOrEmpty(s) Then head = s
            End If


            ' Distance is summed between consecutive output points, not between source rows.
            If hasPrev Then cumDist += GeoDistance.GetDistanceMeters(prevLat, prevLon, lat, lon)
            outIdx += 1
            ' For zero-length segments the sum relies on GeoDistance.GetDistanceMeters, which is
            ' defined elsewhere.
            Dim li As New frmMain.T_GPX_LISTITEM
            li.TimeUtc = If(roundToSecond, New DateTime(tCur.Year, tCur.Month, tCur.Day, tCur.Hour, tCur.Minute, tCur.Second, 0), tCur)
            li.Latitude = lat
            li.Longitude = lon
            li.Elevation = elev
            li.Speed = spd
            li.Slope = slope
            li.Gap = gap
            li.Distance = cumDist
            li.Heading = head

            If Globals.LVW_LABL < it.SubItems.Count Then li.Label = GetSubText(it, Globals.LVW_LABL)
            If Globals.LVW_DESC < it.SubItems.Count Then li.Description = GetSubText(it, Globals.LVW_DESC)

            Dim lvi As New ListViewItem(outIdx.ToString())
            ' Pads the row to the column count before ApplyToSubItems writes by column index.
            EnsureSubItemsCapacity(lvi, dst.Columns.Count)
            GpxListViewRegister.ApplyToSubItems(lvi, li, False, False, Nothing)
            ' Overwrites the number column with the 1-based output sequence, not the source row
            ' number.
            lvi.SubItems(Globals.LVW_NO).Text = outIdx.ToString()
            dst.Items.Add(lvi)

            prevLat = lat
            prevLon = lon
            hasPrev = True
            prevHead = head

            tCur = tCur.AddSeconds(intervalSec)
            ' Truncates again after adding the interval, so the ticks stay on whole seconds.
            If roundToSecond Then tCur = New DateTime(tCur.Year, tCur.Month, tCur.Day, tCur.Hour, tCur.Minute, tCur.Second, 0)
        Loop

        dst.EndUpdate()
    End Sub
    ' --- small helpers ---------------------------------------------------------
    Private Function GetSubText(it As ListViewItem, subIdx As Integer) As String
        If it Is Nothing Then Return String.Empty
        If subIdx < 0 OrElse subIdx >= it.SubItems.Count Then Return String.Empty
        Return it.SubItems(subIdx).Text
    End Function

    ''' <summary>
    ''' Tries current-culture parsing first, then the listed invariant formats, which are read as
    ''' UTC. It returns DateTime.MinValue when every attempt fails.
    ''' </summary>
    Private Function SafeParseDate(s As String) As DateTime
        Dim dt As DateTime
        If DateTime.TryParse(s, dt) Then Return dt
        If DateTime.TryParseExact(s,
                               {"yyyy-MM-dd HH:mm:ss.fff", "yyyy-MM-dd HH:mm:ss",
                                "yyyy/MM/dd HH:mm:ss.fff", "yyyy/MM/dd HH:mm:ss",
                                "yyyy-MM-ddTHH:mm:ss.fffZ", "yyyy-MM-ddTHH:mm:ssZ"},
                               Globalization.CultureInfo.InvariantCulture,
                               Globalization.DateTimeStyles.AssumeUniversal Or Globalization.DateTimeStyles.AdjustToUniversal,
                               dt) Then Return dt
        Return DateTime.MinValue
    End Function

    ''' <summary>
    ''' Invariant culture is tried first, so "1.5" reads as 1.5 even where the current culture uses
    ''' a comma for decimals. Current culture is the second try, and the fallback value is used when
    ''' both fail.
    ''' </summary>
    Private Sub TryParseDoubleSoft(s As String, ByRef valueOut As Double, fallback As Double)
        Dim d As Double
        If Double.TryParse(s, System.Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d) Then
            valueOut = d : Exit Sub
        End If
        If Double.TryParse(s, System.Globalization.NumberStyles.Float, Globalization.CultureInfo.CurrentCulture, d) Then
            valueOut = d : Exit Sub
        End If
        valueOut = fallback
    End Sub

    Private Sub EnsureSubItemsCapacity(item As ListViewItem, need As Integer)
        If item Is Nothing Then Return
        Do While item.SubItems.Count < need
            item.SubItems.Add(String.Empty)
        Loop
    End Sub
    ''' <summary>
    ''' Adds a panel holding one docked list view, then re-docks all panels. It returns the new
    ''' index into units, or -1 when pnlBack is Nothing.
    ''' </summary>
    Private Function AddListViewPanelUnit(pnlBack As Panel,
                              ByRef units As List(Of ListView),
                              baseName As String,
                              Optional panelHeight As Integer = 120) As Integer
        If pnlBack Is Nothing Then Return -1
        If units Is Nothing Then units = New List(Of ListView)()

        Dim idx As Integer = units.Count
        Dim pnl As New Panel()
        ' Names carry the index, e.g. "Unit0" and "Unit_ListView0".
        pnl.Name = String.Format("{0}{1}", baseName, idx)
        pnl.BorderStyle = BorderStyle.None                 ' 枠やめ

        Dim lv As New ListView()
        lv.Name = String.Format("{0}_ListView{1}", baseName, idx)
        lv.View = View.Details
        lv.Dock = DockStyle.Fill

        pnl.Controls.Add(lv)
        pnlBack.Controls.Add(pnl)
        units.Add(lv)

        ' Only the last control in pnlBack fills the remaining space; every earlier panel is
        ' docked to the top at panelHeight.
        Dim lastIndex As Integer = pnlBack.Controls.Count - 1
        For i As Integer = 0 To lastIndex
            Dim p = TryCast(pnlBack.Controls(i), Panel)
            If p Is Nothing Then Continue For
            If i = lastIndex Then
                p.Dock = DockStyle.Fill              ' last explicit
            Else
                p.Dock = DockStyle.Top
                p.Height = panelHeight
            End If
        Next

        Return idx
    End Function

    Private Sub RemoveListViewPanelUnitAt(pnlBack As Panel,
                                  ByRef units As List(Of ListView),
                                  index As Integer,
                                  Optional panelHeight As Integer = 120)
        If pnlBack Is Nothing OrElse units Is Nothing OrElse index < 0 OrElse index >= units.Count Then Exit Sub

        ' The parent panel is read before the list view is dropped from units, so it can still be
        ' found and disposed.
        Dim pnlTarget As Panel = TryCast(units(index).Parent, Panel)
        units.RemoveAt(index)

        ' The panel is removed only if it belongs to pnlBack; after removal the remaining indices
        ' in units shift down by one.
        If pnlTarget IsNot Nothing AndAlso pnlTarget.Parent Is pnlBack Then
            pnlBack.Controls.Remove(pnlTarget)
            pnlTarget.Dispose()
        End If

        Dim lastIndex As Integer = pnlBack.Controls.Count - 1
        For i As Integer = 0 To lastIndex
            Dim p = TryCast(pnlBack.Controls(i), Panel)
            If p Is Nothing Then Continue For
            If i = lastIndex Then
                p.Dock = DockStyle.Fill
            Else
                p.Dock = DockStyle.Top
                p.Height = panelHeight
            End If
        Next
    End Sub

    ''' <summary>
    ''' Strips trailing digits: "Unit12" becomes "Unit", and an all-digit name becomes "".
    ''' </summary>
    Private Function baseNameFrom(name As String) As String
        If String.IsNullOrEmpty(name) Then Return ""
        Dim i As Integer = name.Length - 1
        While i >= 0 AndAlso Char.IsDigit(name(i))
            i -= 1
        End While
        Return name.Substring(0, i + 1)
    End Function

    ''' <summary>
    ''' index1 is 1-based, so 1 picks the first panel. Out-of-range values and empty panels give
    ''' Nothing.
    ''' </summary>
    Private Function GetListViewAt(units As List(Of Panel), index1 As Integer) As ListView
        If units Is Nothing OrElse index1 <= 0 OrElse index1 > units.Count Then Return Nothing
        Dim p As Panel = units(index1 - 1)
        If p Is Nothing OrElse p.Controls.Count = 0 Then Return Nothing
        Return TryCast(p.Controls(0), ListView)   ' single ListView assumed
    End Function

    ''' <summary>
    ''' An unparsable string leaves its coordinate at 0. Values are clamped to the spinner range, so
    ''' "95" for latitude becomes 90. The heading text is set as given, even if it is not one of the
    ''' listed labels.
    ''' </summary>
    Public Sub SetRaceParamStart(slat As String, slon As String, sheading As String)

        Dim lat As Double = 0.0R, lon As Double = 0.0R

        TryParseDoubleSoft(slat, lat, lat)
        TryParseDoubleSoft(slon, lon, lon)

        Dim nudVal As Decimal = CDec(lat)
        If nudVal < nudStartLat.Minimum Then nudVal = nudStartLat.Minimum
        If nudVal > nudStartLat.Maximum Then nudVal = nudStartLat.Maximum
        nudStartLat.Value = nudVal

        nudVal = CDec(lon)
        If nudVal < nudStartLon.Minimum Then nudVal = nudStartLon.Minimum
        If nudVal > nudStartLon.Maximum Then nudVal = nudStartLon.Maximum
        nudStartLon.Value = nudVal

        cmbStartHeading.Text = sheading
    End Sub

    Private Sub frmRace_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Debug tracing only; closing is never cancelled.
        CM.DebOut("[FRM][CLO][ING][RCE]", CM.LVL_DEBUG)
        CM.DebOut("[FRM][CLO]RCE]", CM.LVL_DEBUG)
    End Sub

    Private Sub frmRace_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        CM.DebOut("[FRM][CLO][END][RCE]", CM.LVL_DEBUG)
    End Sub

End Class
