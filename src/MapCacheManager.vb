' GMap.NET のタイルキャッシュ(PureImageCache)の初期化・クリア・圧縮を管理する。
Public Module MapCacheManager

    ' ユーザーの AppData 配下に置く決定的なデフォルト配置先
    Private ReadOnly DEFAULT_DIR As String = IO.Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Turbo GPX", "MapCache")

    Private Const DEFAULT_DB As String = "MapCache.db"

    ' アプリ起動時に呼び出し、キャッシュを有効化する。
    ' SQLitePureImageCache を PrimaryCache に設定。
    Public Sub InitMapCache(Optional ByVal baseDir As String = Nothing,
                            Optional ByVal maxSizeMB As Long = 0,
                            Optional ByVal vacuumIfExceeded As Boolean = True,
                            Optional ByVal clearIfExceeded As Boolean = False)

        Call CM.DebOut(String.Format("[MAP][INT][CACHE][BASE:{0}][SIZE:{1}][VACUUM:{2}][CLEAR:{3}]",
                                     baseDir, maxSizeMB, vacuumIfExceeded, clearIfExceeded), CM.LVL_DEBUG)

        ' A null or empty baseDir selects the per-user local application data folder; the
        ' directory is created first because the cache is pointed at it at once.
        Dim dir As String = If(String.IsNullOrEmpty(baseDir), DEFAULT_DIR, baseDir)
        If Not IO.Directory.Exists(dir) Then
            IO.Directory.CreateDirectory(dir)
        End If

        ' A new SQLite cache becomes the only tile cache, with no secondary cache; ServerAndCache
        ' mode lets GMap.NET use both the cache and the tile server.
        Dim cache As New GMap.NET.CacheProviders.SQLitePureImageCache()
        cache.CacheLocation = dir
        GMap.NET.GMaps.Instance.PrimaryCache = cache
        GMap.NET.GMaps.Instance.SecondaryCache = Nothing
        GMap.NET.GMaps.Instance.Mode = GMap.NET.AccessMode.ServerAndCache

        ' 起動時チェック（maxSizeMB > 0のときだけ）
        If maxSizeMB > 0 Then
            ' The size check runs only when maxSizeMB is above zero and the database file already
            ' exists; sizes are whole megabytes, so with a limit of 100 a 100.9 MB file does not
            ' count as over.
            Dim dbPath As String = GetGmdbPath(dir)
            If IO.File.Exists(dbPath) Then
                Dim fi_size_mb As Long = GetFileSizeMB(dbPath)
                If fi_size_mb > maxSizeMB Then
                    ' まず縮小を試す
                    If vacuumIfExceeded Then
                        VacuumFile(dbPath)
                    End If
                    ' それでも閾値を超えてたら全クリア
                    If clearIfExceeded AndAlso GetFileSizeMB(dbPath) > maxSizeMB Then
                        Try
                            ' The re-init call passes only the directory, so maxSizeMB is 0 and
                            ' the size check does not run again; any error from the delete or the
                            ' re-init is swallowed.
                            IO.File.Delete(dbPath)
                            ' 削除後に空のキャッシュを作り直して再登録する
                            InitMapCache(dir)
                        Catch
                        End Try
                    End If
                End If
            End If
        End If

    End Sub

    ' キャッシュ全体をクリアする（キャッシュファイル、無ければ TileDBv5 ディレクトリを削除）。
    Public Sub ClearCache(Optional ByVal baseDir As String = Nothing)
        Dim dir As String = If(String.IsNullOrEmpty(baseDir), DEFAULT_DIR, baseDir)
        Dim dbPath As String = GetGmdbPath(dir)

        Try
            ' Deletes the database file if one is found; otherwise it removes the whole TileDBv5
            ' tree, and errors such as a locked file are ignored.
            If IO.File.Exists(dbPath) Then
                IO.File.Delete(dbPath)
            Else
                ' フォールバック: TileDBv5 ディレクトリごと削除
                Dim tileDir As String = IO.Path.Combine(dir, "TileDBv5")
                If IO.Directory.Exists(tileDir) Then
                    IO.Directory.Delete(tileDir, True)
                End If
            End If
        Catch
            ' 使用中ロック等で失敗する場合があるが、無視して継続
        End Try

        ' The cache is registered again whether or not the deletion succeeded, so GMap.NET gets a
        ' new cache object for the location.
        InitMapCache(dir)
    End Sub

    ' キャッシュDBのVACUUM（ファイル断片化解消、容量回収）を実行。
    Public Sub VacuumCache(Optional ByVal baseDir As String = Nothing)
        Dim dir As String = If(String.IsNullOrEmpty(baseDir), DEFAULT_DIR, baseDir)
        Dim dbPath As String = GetGmdbPath(dir)
        If IO.File.Exists(dbPath) Then
            VacuumFile(dbPath)
        End If
    End Sub

    ' キャッシュファイルの存在とサイズを表示用文字列で返す。
    Public Function GetCacheInfo(Optional ByVal baseDir As String = Nothing) As String
        Dim dir As String = If(String.IsNullOrEmpty(baseDir), DEFAULT_DIR, baseDir)
        Dim dbPath As String = GetGmdbPath(dir)
        If Not IO.File.Exists(dbPath) Then
            Return "Cache: not found (" & dbPath & ")"
        End If

        ' The size shown is in whole megabytes, rounded down.
        Return "Cache: " & dbPath & " (" & GetFileSizeMB(dbPath).ToString() & " MB)"
    End Function

    ' キャッシュベースディレクトリから Data.gmdb のフルパスを解決する。
    ' GMap.NET は baseDir\TileDBv5\<lang>\Data.gmdb に保存するので、
    ' TileDBv5\ 配下を走査（en, ja 等のデータベースダイレクトリも対応）。
    Private Function GetGmdbPath(ByVal baseDir As String) As String
        ' Tries en first, then the first folder under TileDBv5 that holds Data.gmdb, in the order
        ' GetDirectories returns them; if none exists it still returns the en path, so each caller
        ' checks File.Exists before using it.
        Dim tileDBDir As String = IO.Path.Combine(baseDir, "TileDBv5")
        Dim enDBPath As String = IO.Path.Combine(tileDBDir, "en", "Data.gmdb")

        ' デフォルト言語 "en" を優先
        If IO.File.Exists(enDBPath) Then Return enDBPath

        ' TileDBv5 配下の任意の言語ディレクトリを検索
        If IO.Directory.Exists(tileDBDir) Then
            For Each langDir As String In IO.Directory.GetDirectories(tileDBDir)
                Dim dbPath As String = IO.Path.Combine(langDir, "Data.gmdb")
                If IO.File.Exists(dbPath) Then Return dbPath
            Next
        End If

        Return enDBPath  ' 見つからない場合も en パスを返す（クリア処理等で対応済み）
    End Function

    ' SQLite DB に VACUUM コマンドを発行してファイルサイズを最適化する。
    Private Sub VacuumFile(ByVal dbPath As String)
        ' Pooling=False means closing the connection releases the file instead of keeping it in a
        ' pool; any error, such as a locked database, is swallowed, so callers see the effect only
        ' by reading the file size again.
        Dim connStr As String = "Data Source=" & dbPath & ";Version=3;Pooling=False;Journal Mode=Off;"
        Dim conn As System.Data.SQLite.SQLiteConnection = Nothing
        Try
            conn = New System.Data.SQLite.SQLiteConnection(connStr)
            conn.Open()
            Dim cmd As New System.Data.SQLite.SQLiteCommand("VACUUM;", conn)
            cmd.ExecuteNonQuery()
        Catch
            ' ロック中などで失敗するが無視
        Finally
            If conn IsNot Nothing Then
                Try
                    conn.Close()
                Catch
                End Try
            End If
        End Try
    End Sub

    ' ファイルサイズを MB 単位で返す（失敗時は 0）。
    Private Function GetFileSizeMB(ByVal path As String) As Long
        Try
            Dim fi As New IO.FileInfo(path)
            ' Integer division truncates twice: 1,572,864 bytes gives 1536 KB and then 1 MB; a
            ' file under 1 MB and a failed read both give 0.
            Return fi.Length \ 1024 \ 1024
        Catch
            Return 0
        End Try
    End Function

End Module
