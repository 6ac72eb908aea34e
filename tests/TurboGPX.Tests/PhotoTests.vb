Imports System.Reflection
Imports System.Text
Imports System.Xml.Linq
Imports Xunit
Imports Turbo_GPX
Imports <xmlns="http://www.topografix.com/GPX/1/1">

''' <summary>
''' Tests of photo linking and of GPX from photos, built on JPEGs assembled byte by byte so that
''' each one carries exactly the Exif and XMP metadata a case needs.
''' </summary>
Public Class PhotoTests

    ''' <summary>
    ''' One little-endian IFD at offset at (from the TIFF header) of entries (tag, type 2 ASCII / 4 LONG /
    ''' 5 RATIONAL, value bytes), the values longer than 4 bytes placed after it.
    ''' </summary>
    Private Shared Function Ifd(at As Integer, ParamArray entries As (Tag As Integer, Type As Short, Data As Byte())()) As Byte()
        ' The layout follows a TIFF IFD: a 2-byte entry count, then 12 bytes per entry (tag, type,
        ' count, then the value or an offset to it), then a 4-byte next-IFD offset.
        Dim head As New List(Of Byte)(BitConverter.GetBytes(CShort(entries.Length)))
        Dim data As New List(Of Byte)
        For Each e In entries
            ' Count is in units of the type: 8 bytes per RATIONAL, 4 per LONG and 1 otherwise. So
            ' R(35, 0, 0)'s 24 bytes give count 3, and A("N")'s 2 bytes give count 2.
            Dim count = e.Data.Length \ If(e.Type = 5, 8, If(e.Type = 4, 4, 1))
            head.AddRange(BitConverter.GetBytes(CUShort(e.Tag)).Concat(BitConverter.GetBytes(e.Type)).Concat(BitConverter.GetBytes(count)))
            ' Values of up to 4 bytes sit in the entry itself, zero-padded to 4 bytes; longer
            ' values go into the data area after the IFD.
            If e.Data.Length <= 4 Then
                head.AddRange(e.Data.Concat(New Byte(3 - e.Data.Length) {}))
            Else
                ' The offset is measured from the TIFF header: at, plus 2 for the count, 12 per
                ' entry and 4 for the next-IFD link, plus the bytes earlier long values already
                ' took.
                head.AddRange(BitConverter.GetBytes(at + 6 + 12 * entries.Length + data.Count))
                data.AddRange(e.Data)
            End If
        Next
        ' The four zero bytes are the next-IFD offset and end the chain; the long values follow.
        Return head.Concat(New Byte(3) {}).Concat(data).ToArray()
    End Function

    ''' <summary>
    ''' ASCII values carry their NUL terminator, so it is counted in the entry's count.
    ''' </summary>
    Private Shared Function A(s As String) As Byte()
        Return Encoding.ASCII.GetBytes(s & vbNullChar)
    End Function

    ''' <summary>
    ''' Each value becomes a RATIONAL of x·1,000,000 over 1,000,000, e.g. 35.00001 gives
    ''' 35000010/1000000. CUInt rounds to the nearest integer and cannot take a negative, which is
    ''' why altitude goes in as an absolute value with a separate sign byte.
    ''' </summary>
    Private Shared Function R(ParamArray v As Double()) As Byte()
        Return v.SelectMany(Function(x) BitConverter.GetBytes(CUInt(x * 1000000.0)).Concat(BitConverter.GetBytes(1000000UI))).ToArray()
    End Function

    ''' <summary>
    ''' This is an APP1 marker followed by a big-endian length that includes its own two bytes, so a
    ''' 100-byte payload gives 00 66.
    ''' </summary>
    Private Shared Function Seg(payload As Byte()) As Byte()
        Return New Byte() {&HFF, &HE1, CByte((payload.Length + 2) >> 8), CByte((payload.Length + 2) And &HFF)}.Concat(payload).ToArray()
    End Function

    ''' <summary>
    ''' Writes dir\name.jpg, a tiny JPEG with an Exif APP1 (DateTimeOriginal shoot; GPS pos = {lat, lon, ele}
    ''' and GPS time utc, both "yyyy:MM:dd HH:mm:ss") and an XMP APP1 with dc:title; each left out when Nothing.
    ''' </summary>
    Private Shared Sub WriteJpeg(dir As String, name As String, Optional shoot As String = Nothing, Optional pos As Double() = Nothing,
                                 Optional utc As String = Nothing, Optional title As String = Nothing)
        Dim jpg As Byte()
        ' An 8×8 bitmap saved as JPEG gives a valid image to carry the metadata.
        Using bmp As New Bitmap(8, 8), ms As New MemoryStream()
            bmp.Save(ms, Imaging.ImageFormat.Jpeg)
            jpg = ms.ToArray()
        End Using
        Dim segs As New List(Of Byte)
        ' The TIFF block is built when any Exif or GPS field is given; parts left out become empty
        ' IFDs.
        If shoot IsNot Nothing OrElse pos IsNot Nothing OrElse utc IsNot Nothing Then
            ' 38 is where the Exif IFD starts: the 8-byte header plus the first IFD's 2 + 2·12 + 4
            ' = 30 bytes. With no shoot time, this is an empty 6-byte IFD.
            Dim exifIfd = If(shoot Is Nothing, Ifd(38), Ifd(38, (&H9003, 2S, A(shoot))))
            Dim gps As New List(Of (Tag As Integer, Type As Short, Data As Byte()))
            ' Latitude and longitude go in as whole degrees in the first rational, with zero
            ' minutes and seconds, and always with N and E as references.
            If pos IsNot Nothing Then gps.AddRange({(1, 2S, A("N")), (2, 5S, R(pos(0), 0, 0)), (3, 2S, A("E")), (4, 5S, R(pos(1), 0, 0)),
                                                    (5, 1S, New Byte() {If(pos(2) < 0, 1, 0)}), (6, 5S, R(Math.Abs(pos(2))))})   ' altitude ref 1: below sea level
            If utc IsNot Nothing Then
                ' The time part of utc becomes three rationals (hour, minute, second). Its first
                ' 10 characters, e.g. 2024:01:01, become the date string.
                Dim t = Date.ParseExact(utc, "yyyy:MM:dd HH:mm:ss", Nothing)
                gps.AddRange({(7, 5S, R(t.Hour, t.Minute, t.Second)), (&H1D, 2S, A(utc.Substring(0, 10)))})
            End If
            ' This is a little-endian TIFF header with the first IFD at offset 8. That IFD's two
            ' LONG entries point at the Exif IFD at 38 and at the GPS IFD right after it.
            Dim tiff = New Byte() {&H49, &H49, 42, 0, 8, 0, 0, 0}.
                Concat(Ifd(8, (&H8769, 4S, BitConverter.GetBytes(38)), (&H8825, 4S, BitConverter.GetBytes(38 + exifIfd.Length)))).
                Concat(exifIfd).Concat(Ifd(38 + exifIfd.Length, gps.ToArray()))
            ' A("Exif" & vbNullChar) yields Exif followed by two NULs, the six-byte identifier
            ' that opens an Exif APP1.
            segs.AddRange(Seg(A("Exif" & vbNullChar).Concat(tiff).ToArray()))
        End If
        If title IsNot Nothing Then
            ' The XMP packet follows its namespace identifier and a NUL. title is pasted into the
            ' markup unescaped, so callers pass plain text.
            segs.AddRange(Seg(Encoding.UTF8.GetBytes("http://ns.adobe.com/xap/1.0/" & vbNullChar &
                "<x:xmpmeta xmlns:x=""adobe:ns:meta/""><rdf:RDF xmlns:rdf=""http://www.w3.org/1999/02/22-rdf-syntax-ns#"">" &
                "<rdf:Description rdf:about="""" xmlns:dc=""http://purl.org/dc/elements/1.1/""><dc:title><rdf:Alt>" &
                $"<rdf:li xml:lang=""x-default"">{title}</rdf:li></rdf:Alt></dc:title></rdf:Description></rdf:RDF></x:xmpmeta>")))
        End If
        ' The segments go right after the 2-byte start-of-image marker, ahead of the encoder's own
        ' segments.
        IO.File.WriteAllBytes(IO.Path.Combine(dir, name & ".jpg"), jpg.Take(2).Concat(segs).Concat(jpg.Skip(2)).ToArray())
    End Sub

    ''' <summary>
    ''' Runs act: each folder or save dialog it opens is answered OK with the next of paths; each
    ''' message box is closed and its text returned.
    ''' </summary>
    Private Shared Function Answer(act As Action, ParamArray paths As String()) As List(Of String)
        ' Message box texts are collected in the order the boxes appeared.
        Dim texts As New List(Of String)
        ' This is the index of the next path. Each folder or file dialog takes one, so paths must
        ' be listed in the order the dialogs open.
        Dim n As Integer = 0
        WithModal(act, Sub(b)
                           ' This reads a private owner field of the modal form; a form whose type
                           ' has none is treated as a message box. It depends on the private
                           ' fields of the WinForms implementation the tests run on.
                           Dim dlg = b.GetType().GetField("owner", BindingFlags.Instance Or BindingFlags.NonPublic)?.GetValue(b)
                           If dlg Is Nothing Then
                               texts.Add(CStr(b.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(b)))
                               b.Close()
                           ElseIf TypeOf dlg Is FolderBrowserDialog Then
                               dlg.SelectedPath = paths(n)
                               n += 1
                               b.DialogResult = DialogResult.OK
                           Else   ' the file name box, then the dialog's own Save button
                               ' Typing the name and clicking the dialog's accept button lets the
                               ' dialog run its own OK handling, instead of only setting
                               ' DialogResult.
                               GetType(FileDialog).GetField("fileNameComboBox", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(dlg).Text = paths(n)
                               n += 1
                               DirectCast(b.AcceptButton, Button).PerformClick()
                           End If
                       End Sub)
        Return texts
    End Function

    Private Shared Function NewDir() As String
        ' TempPath with an empty extension gives a new unique folder name.
        Return IO.Directory.CreateDirectory(TempPath("")).FullName
    End Function

    <Fact>
    Public Sub LinkPhotos_MarksRowsByShootTimeGpsTimeAndPosition_SelectedRowShowsPreview()
        Dim dir = NewDir()
        WriteJpeg(dir, "shoot", shoot:="2024:01:01 09:01:05")                      ' Tokyo time of row 1 + 5 s
        WriteJpeg(dir, "gps", pos:={36.0, 140.0, 0}, utc:="2024:01:01 00:02:00")   ' GPS time of row 2, far away
        WriteJpeg(dir, "pos", pos:={35.00001, 139.0, 0})                          ' about 1 m from row 0
        WriteJpeg(dir, "none")
        ' The track has four rows at minutes 0 to 3. The none photo carries no metadata and
        ' nothing matches row 3, so that row stays unmarked.
        Dim f = OpenMainWithTrack(TrackGpx({0, 1, 2, 3}))
        Try
            ' The map form is opened first, because the link command sits on its menu.
            f.mnuMapView.PerformClick()
            Answer(Sub() Run(f.mapForm, "mnuMapToolLinkPhotoGo_Click", f.mapForm.mnuMapToolLinkPhotoGo), dir)   ' map Tool ▸ Link Photos...
            ' The expected marks are: row 0 by position, row 1 by shoot time, row 2 by GPS time.
            Assert.Equal({"📍", "📷", "🛰️", ""}, f.lvwGpx.Items.Cast(Of ListViewItem)().Select(Function(i) i.SubItems(0).Text).ToArray())

            ' These photos lie far from the track and serve only to make a GPX, checking that
            ' doing so leaves the current link in place.
            Dim other = NewDir()
            For Each name In {"a", "b", "c", "d"}
                WriteJpeg(other, name, pos:={36.0, 140.0, 0})
            Next
            Answer(Sub() Run(f, "mnuToolGpxfromPhoto_Click", f.mnuToolGpxfromPhoto), other, TempPath(".gpx"))   ' a GPX from another folder keeps the link
            f.lvwGpx.Items(1).Selected = True
            ' Selecting row 1 shows the shoot-time photo. It has no position of its own, so its
            ' marker is expected at row 1's latitude, 35 + 0.00045.
            Pump(Function() f.mapForm.photoOverlay.Markers.Any(Function(m) m.IsVisible))
            Assert.Equal(35.00045, f.mapForm.photoOverlay.Markers.Single(Function(m) m.IsVisible).Position.Lat, 6)
            Assert.StartsWith("Time : 2024-01-01 09:01:05", f.mapForm.photoOverlay.Markers.Single(Function(m) m.IsVisible).ToolTipText)
            f.lvwGpx.Items(1).Selected = False
            f.lvwGpx.Items(3).Selected = True
            ' Row 3 has no photo, so selecting it must leave no marker visible.
            Pump(Function() Not f.mapForm.photoOverlay.Markers.Any(Function(m) m.IsVisible))
            Assert.DoesNotContain(f.mapForm.photoOverlay.Markers, Function(m) m.IsVisible)

            ' Through an exiftool (a test script answering as its -T table does: "-" for each missing tag)
            Dim tool = TempPath(".sh")
            ' The script takes its last argument as a file of photo paths. For each line it prints
            ' latitude 35.00001, longitude 139, elevation 0 and five dashes.
            IO.File.WriteAllText(tool, "#!/bin/sh" & vbLf & "for a; do l=$a; done" & vbLf &
                                 "while read f; do printf '35.00001\t139\t0\t-\t-\t-\t-\t-\n'; done < ""$l""" & vbLf)
            ' The script needs the execute bit to be started in place of exiftool.
            Process.Start("chmod", "+x " & tool).WaitForExit()
            Globals.exiftoolPath = tool
            Globals.exiftoolUse = True
            Answer(Sub() Run(f.mapForm, "mnuMapToolLinkPhotoGo_Click", f.mapForm.mnuMapToolLinkPhotoGo), dir)
            ' All four photos in dir get the script's position, including the one without
            ' metadata. The dash columns come out as an empty label and description.
            Assert.Equal(Enumerable.Repeat("35.00001||", 4), PhotoGpxModule.PhotoList.Select(Function(m) $"{m.Latitude}|{m.Label}|{m.Description}"))
        Finally
            ' Globals and PhotoGpxModule state outlive the test, so they are reset here.
            Globals.exiftoolUse = False
            PhotoGpxModule.PhotoLinkClear(f.lvwGpx, f.mapForm)   ' no link left for later tests
            f.mapForm.Dispose()
            f.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub GpxFromPhoto_WritesGeotaggedPhotosInGpsTimeOrder_RefusesFolderWithoutGps()
        Dim dir = NewDir(), noGps = NewDir(), out = TempPath(".gpx")
        ' Photo a is later in GPS time than b and sits 20 m up. Photo b is 10 m below sea level,
        ' which checks the round trip of the altitude sign byte.
        WriteJpeg(dir, "a", pos:={35.0009, 139.0, 20}, utc:="2024:01:01 00:02:00", title:="Bridge")
        WriteJpeg(dir, "b", pos:={35.0, 139.0, -10}, utc:="2024:01:01 00:00:00", title:="Tower")
        ' Photo c has only a shoot time, so it must be left out of the GPX.
        WriteJpeg(dir, "c", shoot:="2024:01:01 09:01:00")
        WriteJpeg(noGps, "c", shoot:="2024:01:01 09:01:00")
        Dim f = ShowMain()
        Try
            Answer(Sub() Run(f, "mnuToolGpxfromPhoto_Click", f.mnuToolGpxfromPhoto), dir, out)   ' Tool ▸ GPX from Photo...
            ' Points come out sorted by GPS time, b before a, with elevation, ISO UTC time and the
            ' XMP title as name.
            Assert.Equal({"35 -10 2024-01-01T00:00:00.000Z Tower", "35.0009 20 2024-01-01T00:02:00.000Z Bridge"},
                         XDocument.Load(out)...<trkpt>.Select(Function(p) $"{p.@lat} {p.<ele>.Value} {p.<time>.Value} {p.<name>.Value}").ToArray())

            Dim out2 = TempPath(".gpx")
            ' A folder whose only photo lacks GPS yields this message and writes no output file.
            Assert.Equal({"No usable photos (GPS required)."}, Answer(Sub() Run(f, "mnuToolGpxfromPhoto_Click", f.mnuToolGpxfromPhoto), noGps, out2))
            Assert.False(IO.File.Exists(out2))
        Finally
            f.Dispose()
        End Try
    End Sub

End Class
