' Keeps a fixed table of map sources and switches a GMapControl between them by name or by combo
' selection. A combo is filled with the rows whose OptionVisible is set. A selection is resolved
' through the row's CommandName to a table index, and each index gets one provider that is created
' on first use and reused after that. A provider is applied only if it reports at least one
' overlay. Custom rows are served by CustomXyzProvider, which builds tile URLs from the row's
' template, and a thread-static field hands each new instance its Id from Create to the
' constructor.
Imports GMap.NET
Imports GMap.NET.MapProviders
Imports GMap.NET.WindowsForms
Imports System.Windows.Forms
Imports System.Collections.Generic

Public Module MapSourceRegistry

    ''' <summary>
    ''' Builtin rows always resolve to OpenStreetMapProvider.Instance, and their UrlTemplate is not
    ''' read; CustomXyz rows are fetched through their UrlTemplate.
    ''' </summary>
    Public Enum MapKind
        Builtin = 0
        CustomXyz = 1
    End Enum

    ''' <summary>
    ''' A value type, so each read from MAP_TABLE or the combo is a copy, and rows added to the
    ''' combo are boxed.
    ''' </summary>
    Public Structure MapSourceRow
        Public Property Name As String
        Public Property CommandName As String
        Public Property Kind As MapKind
        Public Property UrlTemplate As String
        Public Property MinZ As Integer
        Public Property MaxZ As Integer
        Public Property NeedKey As Boolean
        Public Property Attribution As String
        Public Property OptionVisible As Boolean
    End Structure



    ' 台帳（初期エントリ）
    Public ReadOnly MAP_TABLE As MapSourceRow() = New MapSourceRow() {
        CreateMapSourceRow("OpenStreetMap", "OSM", MapKind.Builtin, "", 1, 19, False, "© OpenStreetMap contributors", True),
        CreateMapSourceRow("OpenTopoMap", "OPENTOPO", MapKind.CustomXyz, "https://tile.opentopomap.org/{z}/{x}/{y}.png", 1, 17, False, "© OpenTopoMap, © OpenStreetMap contributors", True),
        CreateMapSourceRow("CyclOSM", "CYCLOSM", MapKind.CustomXyz, "https://a.tile-cyclosm.openstreetmap.fr/cyclosm/{z}/{x}/{y}.png", 0, 20, False, "CyclOSM, © OpenStreetMap contributors", False),
        CreateMapSourceRow("GSI Standard", "GSI_STD", MapKind.CustomXyz, "https://cyberjapandata.gsi.go.jp/xyz/std/{z}/{x}/{y}.png", 2, 18, False, "国土地理院", False),
        CreateMapSourceRow("GSI Pale", "GSI_PALE", MapKind.CustomXyz, "https://cyberjapandata.gsi.go.jp/xyz/pale/{z}/{x}/{y}.png", 2, 18, False, "国土地理院", False),
        CreateMapSourceRow("GSI Photo", "GSI_PHOTO", MapKind.CustomXyz, "https://cyberjapandata.gsi.go.jp/xyz/seamlessphoto/{z}/{x}/{y}.jpg", 14, 18, False, "国土地理院", False)
    }

    ''' <summary>
    ''' Keyed by MAP_TABLE index and not by combo position, so each table row is built into a
    ''' provider at most once.
    ''' </summary>
    Private ReadOnly _providerCache As New Dictionary(Of Integer, GMapProvider)

    Private Function CreateMapSourceRow(name As String, commandName As String, kind As MapKind, urlTemplate As String, minZ As Integer, maxZ As Integer, needKey As Boolean, attribution As String, optionVisible As Boolean) As MapSourceRow
        Return New MapSourceRow With {
            .Name = name,
            .CommandName = commandName,
            .Kind = kind,
            .UrlTemplate = urlTemplate,
            .MinZ = minZ,
            .MaxZ = maxZ,
            .NeedKey = needKey,
            .Attribution = attribution,
            .OptionVisible = optionVisible
        }
    End Function


    ''' <summary>MapOption のコンボに MAP_TABLE をセット（OptionVisible のみ）</summary>
    ''' <param name="cmb">対象コンボボックス</param>
    Public Sub MapInitMapSourceCombo(cmb As ComboBox)
        If cmb Is Nothing Then Return
        cmb.Items.Clear()
        ' Visible rows keep their table order; with the current table, only rows 0 and 1 are
        ' visible, so the combo lists OpenStreetMap and then OpenTopoMap.
        For Each row In MAP_TABLE
            If row.OptionVisible Then
                cmb.Items.Add(row)
            End If
        Next
        ' Binds the displayed text to the row's Name property.
        cmb.DisplayMember = "Name"
        ' With no visible rows, SelectedIndex stays -1, and ApplyMapFromCombo then does nothing.
        If cmb.Items.Count > 0 Then
            cmb.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>MapOption のコンボ選択からプロバイダを取得（0=OSM, 1=OpenTopoMap）</summary>
    ''' <param name="index">行インデックス</param>
    ''' <returns>対応するプロバイダ</returns>
    Public Function GetProviderByIndex(index As Integer) As GMapProvider
        ' An out-of-range index falls back to the built-in provider without touching the cache.
        If index < 0 OrElse index >= MAP_TABLE.Length Then
            Return OpenStreetMapProvider.Instance
        End If
        If _providerCache.ContainsKey(index) Then
            Return _providerCache(index)
        End If
        Dim row = MAP_TABLE(index)
        Dim p As GMapProvider
        If row.Kind = MapKind.Builtin Then
            p = OpenStreetMapProvider.Instance
        Else
            ' Create must be used here rather than the constructor, because it sets the pending Id
            ' that the constructor copies.
            p = CustomXyzProvider.Create(row)
        End If
        _providerCache(index) = p
        Return p
    End Function

    ''' <summary>MapOption の cmb_MAP 選択で地図を切替える（OSM / OpenTopoMap）</summary>
    Public Sub ApplyMapFromCombo(gmap As GMapControl, cmb As ComboBox)
        If gmap Is Nothing OrElse cmb Is Nothing OrElse cmb.SelectedIndex < 0 Then Return
        ' The row's CommandName is used instead of the combo index, because the combo lists only
        ' visible rows and its positions can differ from table positions.
        Dim row = CType(cmb.SelectedItem, MapSourceRow)
        ApplyMapSource(gmap, row.CommandName)
    End Sub

    ''' <summary>地図ソース名で地図を切替える（OSM / OPENTOPO）</summary>
    ''' <param name="gmap">対象GMapControl</param>
    ''' <param name="sourceName">地図源名（OSM, OPENTOPO 等）</param>
    ''' <returns>成功時True</returns>
    Public Function ApplyMapSource(gmap As GMapControl, sourceName As String) As Boolean
        If gmap Is Nothing Then Return False
        ' For example, " opentopo " is trimmed and compared without regard to case, so it matches
        ' CommandName "OPENTOPO" at index 1.
        Dim idx = FindMapSourceIndex(sourceName)
        If idx < 0 Then Return False
        Dim provider As GMapProvider = GetProviderByIndex(idx)
        Dim nOverlays = CountProviderOverlays(provider)
        ' A provider with no non-null overlays is rejected, and the control keeps its current
        ' provider.
        If nOverlays = 0 Then Return False
        gmap.MapProvider = provider
        ' The reload is skipped until the control's window handle exists.
        If gmap.IsHandleCreated AndAlso gmap.Created Then gmap.ReloadMap()
        Return True
    End Function

    ''' <summary>地図ソース名に対応する MAP_TABLE インデックスを返す</summary>
    ''' <param name="sourceName">地図源名</param>
    ''' <returns>インデックス、見つからなければ -1</returns>
    Public Function FindMapSourceIndex(sourceName As String) As Integer
        If String.IsNullOrWhiteSpace(sourceName) Then Return -1
        Dim name = sourceName.Trim()
        For i = 0 To MAP_TABLE.Length - 1
            Dim row = MAP_TABLE(i)
            ' For each row, CommandName is checked before Name, and the first matching row wins.
            If String.Equals(row.CommandName, name, StringComparison.OrdinalIgnoreCase) Then
                Return i
            End If
            If String.Equals(row.Name, name, StringComparison.OrdinalIgnoreCase) Then
                Return i
            End If
        Next
        Return -1
    End Function

    Public Function CountProviderOverlays(p As GMapProvider) As Integer
        If p Is Nothing Then Return 0
        Dim arr = p.Overlays
        If arr Is Nothing Then Return 0
        Dim cnt As Integer = 0
        ' Only non-null entries are counted, so an array that holds only Nothing counts as 0.
        For Each prov In arr
            If prov IsNot Nothing Then cnt += 1
        Next
        Return cnt
    End Function

End Module

Friend NotInheritable Class CustomXyzProvider
    Inherits GMapProvider

    ''' <summary>
    ''' Carries the Guid from Create to the constructor on the same thread; the constructor clears
    ''' it after copying it.
    ''' </summary>
    <ThreadStatic> Private Shared _pendingId As Guid
    Private ReadOnly _id As Guid
    Private ReadOnly _name As String
    Private ReadOnly _urlTemplate As String

    Public Shared Function Create(row As MapSourceRow) As CustomXyzProvider
        ' A fresh Guid on every call gives each instance a distinct Id.
        _pendingId = Guid.NewGuid()
        Return New CustomXyzProvider(row)
    End Function

    Private Sub New(row As MapSourceRow)
        _id = _pendingId
        _pendingId = Guid.Empty
        _name = row.Name
        _urlTemplate = row.UrlTemplate
    End Sub

    Public Overrides ReadOnly Property Id As Guid
        Get
            ' While _id is still empty, for example during base construction before the
            ' constructor body runs, the pending Guid is returned instead.
            If _id <> Guid.Empty Then Return _id
            If _pendingId <> Guid.Empty Then Return _pendingId
            Return Guid.Empty
        End Get
    End Property

    Public Overrides ReadOnly Property Name As String
        Get
            Return _name
        End Get
    End Property

    Public Overrides ReadOnly Property Projection As PureProjection
        Get
            Return Global.GMap.NET.Projections.MercatorProjection.Instance
        End Get
    End Property

    Public Overrides ReadOnly Property Overlays As GMapProvider()
        Get
            ' The provider is its own single overlay, so CountProviderOverlays returns 1 for it.
            Return New GMapProvider() {Me}
        End Get
    End Property

    Public Overrides Function GetTileImage(pos As GPoint, zoom As Integer) As PureImage
        ' An empty template yields no tile, and no request is made.
        If String.IsNullOrEmpty(_urlTemplate) Then Return Nothing
        ' For example, with template ".../{z}/{x}/{y}.png", zoom 5 and pos (28, 12), the URL
        ' becomes ".../5/28/12.png".
        Dim url = _urlTemplate.Replace("{z}", zoom.ToString()).Replace("{x}", pos.X.ToString()).Replace("{y}", pos.Y.ToString())
        Try
            Return GetTileImageUsingHttp(url)
        Catch ex As Exception
            CM.DebOut($"[MAP][EXC][GET][TMO][{url}]", CM.LVL_DEBUG)
            Return Nothing
        End Try
    End Function

End Class
