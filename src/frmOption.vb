''' <summary>
''' File ▸ Option. Shows the street-view mode, the time zone, the slope calculation and the map
''' source; OK writes them to MainForm.prmStreetView, Globals.myTimeZone, MainForm.prmSlope and the
''' map's provider, where SaveINI keeps them ([STREETVIEW] mode, [TIMEZONE] id, [SLOPE], [MAP]
''' source). Cancel changes nothing.
''' </summary>
Public Class frmOption
    Public MainForm As frmMain

    ''' <summary>
    ''' Slope methods 0 to 5 of GpxSlope.AssignSlope_Calc.
    ''' </summary>
    Private Const SLOPE_MODE_COUNT As Integer = 6

    Private Sub frmOption_Load(sender As Object, e As EventArgs) Handles Me.Load
        chkStreetView.Checked = MainForm.prmStreetView.mode

        ' The system's zones; a current zone that is not among them (Mono ids, an offset zone) is
        ' put first so it stays selected.
        Dim cur As TimeZoneInfo = Globals.myTimeZone
        cmbTimeZone.DisplayMember = "DisplayName"
        For Each tz As TimeZoneInfo In TimeZoneInfo.GetSystemTimeZones()
            cmbTimeZone.Items.Add(tz)
            If cur IsNot Nothing AndAlso tz.Id = cur.Id Then cmbTimeZone.SelectedItem = tz
        Next
        If cmbTimeZone.SelectedIndex < 0 AndAlso cur IsNot Nothing Then
            cmbTimeZone.Items.Insert(0, cur)
            cmbTimeZone.SelectedIndex = 0
        End If

        For i As Integer = 0 To SLOPE_MODE_COUNT - 1
            cmbSlope.Items.Add(MainForm.GetSlopCalcName(i))
        Next
        ' An unknown method shows as 1 (raw), LoadSlope's default.
        cmbSlope.SelectedIndex = ClampInt(MainForm.prmSlope.idx, 0, SLOPE_MODE_COUNT - 1, SLOPE_MODE_RAW)
        SetNud(nudWinSize, MainForm.prmSlope.win_siz)
        ' Gap and distance are in m here, as prmSlope holds them (the INI holds km).
        SetNud(nudGap, CDec(MainForm.prmSlope.gap))
        SetNud(nudDistance, CDec(MainForm.prmSlope.distance))

        ' The map's current source; one the combo does not list (/MAP can set it) stays unselected,
        ' so OK keeps it.
        MapSourceRegistry.MapInitMapSourceCombo(cmb_MAP)
        cmb_MAP.SelectedIndex = cmb_MAP.FindStringExact(MainForm.mapForm.GMC.MapProvider?.Name)
    End Sub

    Private Sub SetNud(nud As NumericUpDown, value As Decimal)
        nud.Value = Math.Min(nud.Maximum, Math.Max(nud.Minimum, value))
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        MainForm.prmStreetView.mode = chkStreetView.Checked
        Dim tz As TimeZoneInfo = TryCast(cmbTimeZone.SelectedItem, TimeZoneInfo)
        If tz IsNot Nothing Then Globals.myTimeZone = tz
        MainForm.prmSlope.idx = cmbSlope.SelectedIndex
        MainForm.prmSlope.win_siz = CInt(nudWinSize.Value)
        MainForm.prmSlope.gap = CSng(nudGap.Value)
        MainForm.prmSlope.distance = CSng(nudDistance.Value)
        MapSourceRegistry.ApplyMapFromCombo(MainForm.mapForm.GMC, cmb_MAP)
        Me.DialogResult = DialogResult.OK
    End Sub
End Class
