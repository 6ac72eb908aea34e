' Watches one folder for new or rewritten .json files and adds each file's position to the map
' form as a pin. StartJsonWatch stores the folder, map form and list view in module fields and
' replaces any earlier watcher. The event handler reads those fields, waits briefly, then parses
' latitude, longitude and optional elevation off the UI thread. It marshals the pin back through
' Invoke. A single IsBusy flag lets one file be handled at a time: events that arrive while it is
' set are dropped, not queued. StopJsonWatch only disables events and leaves the watcher allocated
' until the next start.
Imports System.IO
Imports System.Text.Json
Imports GMap.NET

Public Module JsonWatchModule
    Private Watcher As FileSystemWatcher = Nothing
    ''' <summary>
    ''' Set by the event handler and cleared by its background task, on every exit path of that
    ''' task.
    ''' </summary>
    Private IsBusy As Boolean = False

    Private TargetFolder As String = ""
    Private WatchMapForm As frmMap = Nothing
    Private WatchListView As ListView = Nothing


    ''' <summary>
    ''' Pause before reading a file (200 ms by default). Each StartJsonWatch call overwrites it.
    ''' </summary>
    Private DelayMilliseconds As Integer = 200

    ' Startet die Überwachung eines Ordners auf ankommende JSON-Dateien
    Public Sub StartJsonWatch(ByVal folder As String, mapForm As frmMap, lvw As ListView, Optional delayMs As Integer = 200)
        ' A missing or empty folder returns before touching the fields, so any watch already
        ' running keeps going unchanged.
        If String.IsNullOrEmpty(folder) OrElse Not Directory.Exists(folder) Then Return
        DelayMilliseconds = delayMs

        TargetFolder = folder
        WatchMapForm = mapForm
        WatchListView = lvw

        ' Unhooking and disposing the old watcher first keeps two watchers from both calling
        ' OnJsonArrived.
        If Watcher IsNot Nothing Then
            Watcher.EnableRaisingEvents = False
            RemoveHandler Watcher.Created, AddressOf OnJsonArrived
            RemoveHandler Watcher.Changed, AddressOf OnJsonArrived
            Watcher.Dispose()
        End If

        Watcher = New FileSystemWatcher()
        Watcher.Path = TargetFolder
        Watcher.Filter = "*.json"
        Watcher.NotifyFilter = NotifyFilters.FileName Or NotifyFilters.LastWrite

        AddHandler Watcher.Created, AddressOf OnJsonArrived
        ' Both events go to one handler, so a single file write can fire it more than once. The
        ' IsBusy gate discards the extra calls.
        AddHandler Watcher.Changed, AddressOf OnJsonArrived

        Watcher.EnableRaisingEvents = True
    End Sub

    ' Beendet die Überwachung.
    Public Sub StopJsonWatch()
        If Watcher IsNot Nothing Then
            Watcher.EnableRaisingEvents = False
        End If
    End Sub

    ' *.json Datei 'angekommen'.
    ' Event 'OnJsonArrived' behandelt das 'ankommen' einer *.json Datei.
    Private Sub OnJsonArrived(sender As Object, e As FileSystemEventArgs)
        If WatchMapForm Is Nothing OrElse WatchListView Is Nothing OrElse IsBusy Then Return
        IsBusy = True

        Task.Run(
            Async Function() As Task
                Try
                    ' The delay gives the writer time to finish before reading. A file deleted in
                    ' the meantime is skipped.
                    Await Task.Delay(DelayMilliseconds)
                    If Not File.Exists(e.FullPath) Then
                        IsBusy = False
                        Return
                    End If
                    CM.DebOut($"[JSN][WCH][{e.FullPath}]", DebugLvl.Enter)
                    Dim ptWpt As ImportPoint = ParseGpsLogJson(e.FullPath)
                    If ptWpt Is Nothing Then
                        IsBusy = False
                        Return
                    End If
                    ' Punkt hinzufügen (mit Höhe, falls bekannt)
                    If ptWpt.Elev.HasValue Then
                        ' The task runs on a thread-pool thread, so the map update is marshalled
                        ' to the form's UI thread. Elevation is passed only when the JSON had it.
                        WatchMapForm.Invoke(Sub() WatchMapForm.AddPinOnMap(WatchListView, ptWpt.Pt, True, ptWpt.Elev.Value, False))
                    Else
                        WatchMapForm.Invoke(Sub() WatchMapForm.AddPinOnMap(WatchListView, ptWpt.Pt, True, Nothing, False))
                    End If
                Catch ex As Exception
                    CM.DebOut($"[ERR][JSN][WCH][{ex.Message}]", DebugLvl.Err)
                Finally
                    IsBusy = False
                End Try
            End Function)
    End Sub

    ' Liest eine *.json Datei mit Position (und optional Höhe) ein
    Private Function ParseGpsLogJson(ByVal filePath As String) As ImportPoint
        Try
            Dim jsonText As String = File.ReadAllText(filePath, New System.Text.UTF8Encoding(False))
            Dim options As New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True}
            ' Matching is case-insensitive. If latitude or longitude is absent, it stays 0, so a
            ' file with neither yields a pin at 0,0.
            Dim dto As GpsLogDto = JsonSerializer.Deserialize(Of GpsLogDto)(jsonText, options)

            ' A JSON text of null deserializes to Nothing and is ignored. Read or syntax errors
            ' land in the Catch and also return Nothing.
            If dto Is Nothing Then Return Nothing

            Dim p As New PointLatLng(dto.Latitude, dto.Longitude)

            ' Elevation in Meter
            Dim elev As Nullable(Of Double) = Nothing
            If dto.Elevation.HasValue Then elev = dto.Elevation.Value

            Return New ImportPoint With {
                .Pt = p,
                .Elev = elev
            }

        Catch ex As Exception
            CM.DebOut($"[ERR][JSN][WCH][PSE][{ex.Message}]", DebugLvl.Err)
            Return Nothing
        End Try
    End Function

    Private Class ImportPoint
        Public Pt As PointLatLng
        Public Elev As Nullable(Of Double)
    End Class

    Private Class GpsLogDto
        Public Property Latitude As Double
        Public Property Longitude As Double
        Public Property Elevation As Nullable(Of Double)
    End Class
End Module
