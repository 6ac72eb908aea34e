Imports Xunit
Imports Turbo_GPX

Public Class FeatureTests

    ''' <summary>"$" & body & "*hh" with the NMEA checksum (XOR of the body's characters).</summary>
    Private Shared Function Nmea(body As String) As String
        ' Each character code is folded in with XOR, and X2 formats the result as two upper-case
        ' hex digits. For example, a sum of 10 becomes "0A", which gives the same "*hh" tail that
        ' a receiver would send.
        Dim sum As Integer = 0
        For Each c As Char In body
            sum = sum Xor AscW(c)
        Next
        Return "$" & body & "*" & sum.ToString("X2")
    End Function

    <Fact>
    Public Sub OpenFileText_NmeaFile_LoadsFixesIntoList()
        ' There are seven sentences. The third has a literal checksum that does not match its
        ' body, and the fourth is a void (V) RMC with empty position fields. The fifth uses the GN
        ' talker, and the last two cross midnight in the southern and western hemispheres.
        Dim lines As String() = {
            Nmea("GPRMC,030405.00,A,3530.0000,N,13945.0000,E,10.0,90.0,020124,,,A"),
            Nmea("GPGGA,030405.00,3530.0000,N,13945.0000,E,1,08,1.0,12.5,M,39.0,M,,"),
            "$GPGGA,030406.00,3530.0100,N,13945.0000,E,1,08,1.0,13.0,M,39.0,M,,*00",
            Nmea("GPRMC,030407.00,V,,,,,,,020124,,,N"),
            Nmea("GNGGA,030408.00,3530.0200,N,13945.0000,E,1,08,1.0,14.0,M,39.0,M,,"),
            Nmea("GPRMC,235959.00,A,3530.0300,S,13945.0000,W,0.0,0.0,020124,,,A"),
            Nmea("GPGGA,000001.00,3530.0400,S,13945.0000,W,1,08,1.0,15.0,M,39.0,M,,")}
        ' The lines are joined with CRLF into one temporary .txt file, which the text import reads
        ' below.
        Dim path As String = WriteTemp(String.Join(vbCrLf, lines), ".txt")
        Dim f = ShowMain()
        Try
            ' File ▸ Open ▸ NMEA... asks for the text file as Text... does.
            Dim title As String = Nothing
            ' PerformClick opens a modal file dialog. The handler records its caption and closes
            ' it, so the menu returns without a file, and the file is then loaded straight through
            ' OpenFileText.
            WithModal(Sub() f.NMEAToolStripMenuItem.PerformClick(), Sub(b)
                                                                         title = b.Text
                                                                         b.Close()
                                                                     End Sub)
            Assert.Equal("Open Text File", title)
            InputTextFileProc.OpenFileText(f, path)

            ' Bad checksum and void RMC are skipped; GGA+RMC of one time make one point.
            Assert.Equal(4, f.lvwGpx.Items.Count)
            Dim r = f.MasterRows
            ' Coordinates are in ddmm.mmmm form: 3530.0000 is 35° plus 30/60, which is 35.5, and
            ' 13945.0000 is 139° plus 45/60, which is 139.75. The 12.5 m elevation comes from the
            ' GGA of the same time.
            Assert.Equal(35.5, r(0).Latitude, 9)
            Assert.Equal(139.75, r(0).Longitude, 9)
            Assert.Equal(12.5, r(0).Elevation, 9)
            ' The RMC date field 020124 (ddmmyy) combined with the time 030405.00 gives 03:04:05
            ' on 2 January 2024.
            Assert.Equal(New Date(2024, 1, 2, 3, 4, 5), r(0).TimeUtc)
            ' The GN-talker GGA is accepted, and since it has no RMC of its own it takes the date
            ' of the earlier RMC.
            Assert.Equal(New Date(2024, 1, 2, 3, 4, 8), r(1).TimeUtc)
            ' S and W make the values negative, so 3530.0300 S becomes -(35.5 + 0.03/60).
            Assert.Equal(-(35.5 + 0.03 / 60), r(2).Latitude, 9)
            Assert.Equal(-139.75, r(2).Longitude, 9)
            ' A GGA without RMC after midnight takes the next day.
            Assert.Equal(New Date(2024, 1, 3, 0, 0, 1), r(3).TimeUtc)
        Finally
            f.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub ParseGoogleMapsUrl_PrefersPlacePinAndReadsQuery()
        ' The URL holds both an @ viewport centre and a !3d/!4d place pair. The asserts show that
        ' the !3d/!4d pair is used, and that the plus signs in the /place/ segment turn into
        ' spaces in the name.
        Dim r = MapLocationParser.ParseGoogleMapsUrl(
            "https://www.google.com/maps/place/Tokyo+Tower/@35.6500000,139.7400000,17z/data=!3m1!4b1!4m6!3m5!8m2!3d35.6585805!4d139.7454329")
        Assert.True(r.Ok)
        Assert.Equal(35.6585805, r.Latitude, 9)
        Assert.Equal(139.7454329, r.Longitude, 9)
        Assert.Equal("Tokyo Tower", r.Name)

        ' The q parameter is percent-encoded, so %2C decodes to the comma between latitude and
        ' longitude.
        r = MapLocationParser.ParseGoogleMapsUrl("https://maps.google.com/?q=-33.8568%2C151.2153")
        Assert.True(r.Ok)
        Assert.Equal(-33.8568, r.Latitude, 9)
        Assert.Equal(151.2153, r.Longitude, 9)

        ' A short link has no coordinates in its text, so Ok comes back False.
        Assert.False(MapLocationParser.ParseGoogleMapsUrl("https://maps.app.goo.gl/abc").Ok)
    End Sub

    <Fact>
    Public Sub ParsePlusCode_FullCodeDecodesToCellCentre_ShortCodeRefused()
        ' By hand (OLC): 8Q 7X MQ 4F 2R → lat -90+6*20+5*1+13*0.05+2*0.0025+0*0.000125 = 35.655,
        ' lng -180+15*20+19*1+15*0.05+9*0.0025+16*0.000125 = 139.7745; centre + 0.0000625.
        Dim r = MapLocationParser.ParsePlusCode("8Q7XMQ4F+2R")
        Assert.True(r.Ok)
        ' Each expected value is the cell's south-west corner plus half of the last cell size:
        ' 0.000125 / 2 = 0.0000625.
        Assert.Equal(35.6550625, r.Latitude, 9)
        Assert.Equal(139.7745625, r.Longitude, 9)

        ' Padded code: 8Q7X = 35..36 N, 139..140 E, centre 35.5 / 139.5.
        r = MapLocationParser.ParsePlusCode("8q7x0000+")
        Assert.True(r.Ok)
        Assert.Equal(35.5, r.Latitude, 9)
        Assert.Equal(139.5, r.Longitude, 9)

        ' MQ4F+2R lacks the first four digits and is refused. In the next code the A is not an
        ' Open Location Code digit, so that one fails too.
        Assert.False(MapLocationParser.ParsePlusCode("MQ4F+2R").Ok)
        Assert.False(MapLocationParser.ParsePlusCode("8Q7XMQ4A+2R").Ok)
    End Sub

    <Fact>
    Public Sub RecentFiles_RecordsNewestFirstAndReopens()
        ' The two files have the same contents but different paths, so the recent list has to tell
        ' them apart by path.
        Dim a As String = WriteTemp(TrackGpx(), ".gpx")
        Dim b As String = WriteTemp(TrackGpx(), ".gpx")
        Dim f = ShowMain()
        Try
            f.OpenFileGpx(a, 3, 1, 1)
            f.OpenFileGpx(b, 3, 1, 1)
            ' Reopening a moves it back to the top and does not add a second entry, as the count
            ' of one below shows.
            f.OpenFileGpx(a, 3, 1, 1)
            Dim texts = f.mnuFileRecent.DropDownItems.Cast(Of ToolStripItem)().Select(Function(x) x.Text).ToList()
            ' EndsWith is used because the menu item text can hold more than the bare path.
            Assert.EndsWith(a, texts(0))
            Assert.EndsWith(b, texts(1))
            Assert.Equal(1, texts.Where(Function(t) t.EndsWith(a)).Count())

            ' Clearing the data empties the list but keeps the recent-file menu, so item 1 can
            ' still be clicked.
            f.ClearData(True, 0, 3, "", "")
            Assert.Equal(0, f.lvwGpx.Items.Count)
            ' Item 1 is b. Clicking it reloads its three rows and moves b to the top; DoEvents
            ' lets any work posted by the click run before the checks.
            f.mnuFileRecent.DropDownItems(1).PerformClick()
            Application.DoEvents()
            Assert.Equal(3, f.lvwGpx.Items.Count)
            Assert.EndsWith(b, f.mnuFileRecent.DropDownItems(0).Text)

            For i As Integer = 1 To 9                   ' eleven files in all: nine are kept
                f.OpenFileGpx(WriteTemp(TrackGpx(), ".gpx"), 3, 1, 1)
            Next
            ' Eleven different paths have now been opened, but the menu holds nine entries, so the
            ' oldest ones are dropped.
            Assert.Equal(9, f.mnuFileRecent.DropDownItems.Count)
        Finally
            f.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub FindWindow_DatetimeChange_FindsRowAfterTimeGap()
        ' Minutes 0, 1 and 5 give a 60 s gap into row 1 and a 240 s gap into row 2.
        Dim f = OpenMainWithTrack(TrackGpx({0, 1, 5}))   ' 1 min then 4 min apart
        Try
            f.menuEditFind.PerformClick()   ' Edit ▸ Find
            Dim fw As frmFindGPX = f.findgpxForm
            fw.cmbKind.SelectedIndex = 10   ' DateTime Change
            ' Picking the kind puts exactly one UcFindDatetimeChange into the parameter panel;
            ' Single would throw if there were none or several.
            Dim uc = fw.pnlFindParam.Controls.OfType(Of UcFindDatetimeChange)().Single()
            Dim unit As ISearchUnit = uc
            Dim msg As String = ""
            ' Validation fails with the controls at their starting values, and setting nudSecA to
            ' 120 makes it pass.
            Assert.False(unit.ValidateInputs(msg))
            uc.nudSecA.Value = 120
            Assert.True(unit.ValidateInputs(msg))
            ' Searching from the top stops at row 2, whose 240 s gap is the first one over 120 s.
            fw.btnFind.PerformClick()
            Assert.Equal(2, f.lvwGpx.SelectedIndices(0))
            uc.nudSecA.Value = 0
            ' With nudSecA at 0 and nudSecB at 90, a forward search from row 0 finds row 1 (60 s
            ' gap). From row 2 no row follows, so the result is -1.
            uc.nudSecB.Value = 90
            Assert.Equal(1, unit.FindNext(f.lvwGpx, 0, False))
            Assert.Equal(-1, unit.FindNext(f.lvwGpx, 2, False))
        Finally
            f.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub PhotoPreview_ScalesLongEdgeAndAddsBorder()
        Dim path As String = TempPath(".png")
        ' The source is a solid blue 400×200 image, with sides in a 2:1 ratio.
        Using src As New Bitmap(400, 200)
            Using g = Graphics.FromImage(src)
                g.Clear(Color.Blue)
            End Using
            src.Save(path, Imaging.ImageFormat.Png)
        End Using
        Using bmp = PhotoPreviewLoader.LoadPreviewBitmap(path, 100, 3, Color.Red, "")
            ' The long edge of 400 scales to 100, so the short edge of 200 becomes 50. A 3 px
            ' border on every side adds 6, giving 106×56.
            Assert.Equal(New Size(106, 56), bmp.Size)
            Assert.Equal(Color.Red.ToArgb(), bmp.GetPixel(0, 0).ToArgb())
            ' Pixel (0,0) lies in the red border, and (53,28) is the centre of the output, inside
            ' the scaled blue image.
            Assert.Equal(Color.Blue.ToArgb(), bmp.GetPixel(53, 28).ToArgb())
        End Using
        ' A path that does not exist returns Nothing instead of a bitmap.
        Assert.Null(PhotoPreviewLoader.LoadPreviewBitmap(path & ".missing", 100, 3, Color.Red, ""))
    End Sub

End Class
