Imports System.Globalization
Imports System.Reflection
Imports Turbo_GPX

''' <summary>
''' Set-up shared by the test classes: a small GPX track, temp files, a started frmMain, the message
''' pump, frmMain's private handlers, modal boxes and a fresh settings folder.
''' </summary>
Public Module TestTrack

    ''' <summary>
    ''' Points heading north about 50 m apart (lat 35 + 0.00045·i, lon 139), climbing 5 m each from
    ''' 10 m, at the given minutes after 2024-01-01 00:00 UTC (default 0, 1, 2). ext(i) gives point
    ''' i's extensions (Garmin prefixes gpxtpx and gpxpx), or Nothing; name is the metadata name.
    ''' </summary>
    Public Function TrackGpx(Optional minutes As Integer() = Nothing, Optional ext As Func(Of Integer, String) = Nothing,
                             Optional name As String = Nothing) As String
        minutes = If(minutes, {0, 1, 2})
        Dim sb As New Text.StringBuilder(
            "<?xml version=""1.0"" encoding=""UTF-8""?><gpx version=""1.1"" creator=""test"" xmlns=""http://www.topografix.com/GPX/1/1""" &
            " xmlns:gpxtpx=""http://www.garmin.com/xmlschemas/TrackPointExtension/v1"" xmlns:gpxpx=""http://www.garmin.com/xmlschemas/PowerExtension/v1"">")
        If name IsNot Nothing Then sb.Append($"<metadata><name>{name}</name></metadata>")
        sb.Append("<trk><trkseg>")
        For i As Integer = 0 To minutes.Length - 1
            Dim x As String = ext?.Invoke(i)
            sb.Append($"<trkpt lat=""{(35D + 0.00045D * i).ToString(CultureInfo.InvariantCulture)}"" lon=""139.0""><ele>{10 + 5 * i}</ele>" &
                      $"<time>{New Date(2024, 1, 1).AddMinutes(minutes(i)).ToString("yyyy-MM-dd'T'HH:mm:ss'Z'", CultureInfo.InvariantCulture)}</time>" &
                      If(x Is Nothing, "", $"<extensions>{x}</extensions>") & "</trkpt>")
        Next
        Return sb.Append("</trkseg></trk></gpx>").ToString()
    End Function

    Public Function TempPath(ext As String) As String
        Return IO.Path.Combine(IO.Path.GetTempPath(), "tgpx_" & Guid.NewGuid().ToString("N") & ext)
    End Function

    Public Function WriteTemp(text As String, ext As String) As String
        Dim p As String = TempPath(ext)
        IO.File.WriteAllText(p, text)
        Return p
    End Function

    ''' <summary>Pumps messages until until() holds, at most 5 s.</summary>
    Public Sub Pump(until As Func(Of Boolean))
        Dim sw = Diagnostics.Stopwatch.StartNew()
        While Not until() AndAlso sw.ElapsedMilliseconds < 5000
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
    End Sub

    ''' <summary>The program's own start: constructor, Load (Show) and Shown, which ends the start-up input block.</summary>
    Public Function ShowMain() As frmMain
        Dim f As New frmMain()
        f.Show()
        Pump(Function() Not AppInputBlocker.IsBlocked())
        Return f
    End Function

    ''' <summary>ShowMain, then File ▸ Open ▸ New of gpx (default TrackGpx()) as the menu opens each picked file.</summary>
    Public Function OpenMainWithTrack(Optional gpx As String = Nothing) As frmMain
        Dim f = ShowMain()
        f.OpenFileGpx(WriteTemp(If(gpx, TrackGpx()), ".gpx"), 3, 1, 1)
        Return f
    End Function

    ''' <summary>Calls the form's own (private) handler with sender as the program's event would, then pumps once.</summary>
    Public Sub Run(f As Form, handler As String, sender As Object, Optional e As EventArgs = Nothing)
        f.GetType().GetMethod(handler, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(f, {sender, If(e, EventArgs.Empty)})
        Application.DoEvents()
    End Sub

    ''' <summary>Makes row the list's right-clicked row, as the context menu's opening stores it.</summary>
    Public Sub SetCtxRow(f As frmMain, row As Integer)
        GetType(frmMain).GetField("m_CtxLvwItem", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(f, f.lvwGpx.Items(row))
    End Sub

    ''' <summary>Runs act while a timer hands each modal window it opens to onBox, once per window.</summary>
    Public Sub WithModal(act As Action, onBox As Action(Of Form))
        Dim seen As New HashSet(Of Form)
        Using t As New Timer With {.Interval = 100}
            AddHandler t.Tick, Sub()
                                   For Each b In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Modal AndAlso seen.Add(x)).ToList()
                                       onBox(b)
                                   Next
                               End Sub
            t.Start()
            act()
        End Using
    End Sub

    ''' <summary>Runs act in a fresh settings folder (its own INI), then restores folder and licence level.</summary>
    Public Sub InFreshSettings(act As Action)
        Dim dir As String = TempPath("")
        IO.Directory.CreateDirectory(dir)
        Dim mode = LicenseManager.LICENSE_MODE
        Globals.DATA_BASE_DIR = dir
        Try
            act()
        Finally
            Globals.DATA_BASE_DIR = ""
            LicenseManager.LICENSE_MODE = mode
            IO.Directory.Delete(dir, True)
        End Try
    End Sub

End Module
