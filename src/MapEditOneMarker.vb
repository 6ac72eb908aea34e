' Shows one ring marker on a map overlay for the coordinates entered in a DataGridView, whose rows
' are identified by header text and hold their value in column 0. AttachDgv stores the overlay and
' wires three grid events. Each event reads latitude and longitude from the grid and moves the
' marker, creating it on first use, or removes it when the values do not parse. The overlay and
' the single marker live in module fields, so no marker appears before AttachDgv has run, and
' ShowTemporaryMarker reuses that same marker. New markers take their size and cross settings from
' MapEditMarkersDirect but always have a blue ring.
Option Strict On
Option Explicit On

Imports GMap.NET
Imports GMap.NET.WindowsForms.Markers
Imports GMap.NET.WindowsForms
Imports System.Globalization

Imports System.Windows.Forms.VisualStyles.VisualStyleElement

Friend Module MapEditOneMarker

    ' Keys used by mapEdit_Spinner / dataGridView1（Keep rules here in one place）
    Private Const KEY_LAT As String = "Latitude"
    Private Const KEY_LNG As String = "Longitude"
    Private Const KEY_NO As String = "No"
    ''' <summary>
    ''' All values are read from column 0; the key sits in the row header, not in a cell.
    ''' </summary>
    Private Const VAL_COL As Integer = 0

    ' 概要：DataGridView から緯度経度を取り出し、editOverlay にマーカーを追加/移動する

    ' 通常のマーカー（指定された座標にあるLatLngから生成するpin位置）
    'GMapOverlay内の通常のマーカーMain（1つのみ）
    Private editOverlay As GMapOverlay = Nothing
    ''' <summary>
    ''' The single marker this module owns; while it exists it is moved rather than replaced.
    ''' </summary>
    Private editOneMarker As GMapMarker = Nothing

    ' -------------------------------------------------------------------------
    '　概要：DataGridView を渡しておけば適用/リセットをすべて内部で処理
    ' 　　　ダイアログ側からは AttachDgv(...) を1か所で呼びます
    ' -------------------------------------------------------------------------
    Public Sub AttachDgv(dgv As DataGridView, overlay As GMapOverlay)

        ' Each call replaces the stored overlay. Handlers are removed before being added, so
        ' calling this again on the same grid does not subscribe twice; removing a handler that
        ' was never attached does nothing.
        If dgv Is Nothing OrElse overlay Is Nothing Then Exit Sub
        editOverlay = overlay

        RemoveHandler dgv.DataBindingComplete, AddressOf Dgv_DataBindingComplete
        RemoveHandler dgv.CellValueChanged, AddressOf Dgv_CellValueChanged
        RemoveHandler dgv.RowValidated, AddressOf Dgv_RowValidated

        AddHandler dgv.DataBindingComplete, AddressOf Dgv_DataBindingComplete
        AddHandler dgv.CellValueChanged, AddressOf Dgv_CellValueChanged
        AddHandler dgv.RowValidated, AddressOf Dgv_RowValidated
    End Sub

    ' ------------------------------------------------------------------------------------------
    ' 初期化/リセット後に反映！
    ' ------------------------------------------------------------------------------------------
    Private Sub Dgv_DataBindingComplete(sender As Object, e As DataGridViewBindingCompleteEventArgs)
        Dim dgv As DataGridView = TryCast(sender, DataGridView)
        If dgv IsNot Nothing Then ApplyFromGrid(dgv)
    End Sub

    ' ------------------------------------------------------------------------------------------
    ' セル編集（テキスト入力中も即時反映）
    ' ------------------------------------------------------------------------------------------
    Private Sub Dgv_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs)
        ' Skipped while m_IsMapEditUpdating is set and for header row index -1; only edits to the
        ' Latitude or Longitude rows refresh the marker.
        If Globals.m_IsMapEditUpdating Then Exit Sub
        If e.RowIndex < 0 Then Exit Sub
        Dim dgv As DataGridView = TryCast(sender, DataGridView)
        If dgv Is Nothing Then Exit Sub

        Dim row As DataGridViewRow = dgv.Rows(e.RowIndex)
        Dim key As String = GetRowKey(row)
        If key = KEY_LAT OrElse key = KEY_LNG Then
            ApplyFromGrid(dgv)
        End If

    End Sub

    ' ------------------------------------------------------------------------------------------
    ' 行の確定（フォーカス移動や Enter 後）
    ' ------------------------------------------------------------------------------------------
    Private Sub Dgv_RowValidated(sender As Object, e As DataGridViewCellEventArgs)

        ' Same logic as ApplyFromGrid: valid values move the marker, and invalid ones remove it.
        Dim dgv As DataGridView = TryCast(sender, DataGridView)
        Dim lat As Double, lng As Double
        If dgv IsNot Nothing Then
            If TryGetLatLng(dgv, lat, lng) Then
                AddOrMove(lat, lng, dgv)
            Else
                RemoveMarker()
            End If
        End If

    End Sub

    ' ------------------------------------------------------------------------------------------
    ' グリッド内容から緯度経度を取り出して反映
    ' 　※　OK/Reset 後の再反映から呼ばれる！
    ' ------------------------------------------------------------------------------------------
    Public Sub ApplyFromGrid(dgv As DataGridView)

        Dim lat As Double, lng As Double
        If TryGetLatLng(dgv, lat, lng) Then
            AddOrMove(lat, lng, dgv)
        Else
            RemoveMarker()

        End If
    End Sub

    ' Helper（本モジュール内だけで使う）
    Private Function GetRowKey(r As DataGridViewRow) As String
        ' Returns an empty string for a missing header, so such a row never matches a key. Header
        ' text is trimmed, so " Latitude " still matches.
        If r Is Nothing OrElse r.HeaderCell Is Nothing OrElse r.HeaderCell.Value Is Nothing Then Return ""
        Return CStr(r.HeaderCell.Value).Trim()
    End Function


    ' ------------------------------------------------------------------------------------------
    ' ここが唯一の読み取り口：値はすべて「文字列」として取得し、その後に検証/変換
    ' ------------------------------------------------------------------------------------------
    Public Function TryGetLatLng(dgv As DataGridView, ByRef lat As Double, ByRef lng As Double) As Boolean
        lat = 0 : lng = 0
        If dgv Is Nothing Then Return False

        Dim objLat As Object = Nothing
        Dim objLng As Object = Nothing

        ' Every row is scanned, and if a key appears twice the later row's value wins. A missing
        ' row leaves its object as Nothing, which TryToDouble rejects.
        For Each r As DataGridViewRow In dgv.Rows
            If r Is Nothing Then Continue For
            Dim key As String = GetRowKey(r)

            If key = KEY_LAT Then objLat = r.Cells(VAL_COL).Value
            If key = KEY_LNG Then objLng = r.Cells(VAL_COL).Value

        Next

        Dim okLat As Boolean = TryToDouble(objLat, lat)
        Dim okLng As Boolean = TryToDouble(objLng, lng)

        Return (okLat AndAlso okLng)
    End Function

    Public Function TryGetRowNo(dgv As DataGridView, ByRef rowNo As Integer) As Boolean
        rowNo = -1
        If dgv Is Nothing Then Return False

        ' Only the first No row counts: if its value does not parse, the loop exits and False is
        ' returned with rowNo still -1.
        For Each r As DataGridViewRow In dgv.Rows

            If r Is Nothing Then Continue For
            If GetRowKey(r) <> KEY_NO Then Continue For

            Dim n As Integer
            If Not TryParseInt(r.Cells(VAL_COL).Value, n) Then Exit For
            rowNo = n
            Return True

        Next

        Return False
    End Function

    ' ------------------------------------------------------------------------------------------
    ' 以降、純粋変換（UIに触れない）: 文字列→整数/実数
    ' ------------------------------------------------------------------------------------------
    Private Function TryParseInt(v As Object, ByRef n As Integer) As Boolean
        n = 0
        If v Is Nothing Then Return False
        Dim s = CStr(v).Trim()
        If s = "" Then Return False
        ' This overload parses with the current culture's integer rules, unlike TryToDouble, which
        ' uses the invariant culture.
        Return Integer.TryParse(s, n)
    End Function

    Private Function TryToDouble(v As Object, ByRef d As Double) As Boolean
        d = 0.0
        If v Is Nothing Then Return False
        Dim s = CStr(v).Trim()
        If s = "" Then Return False
        ' Thousands separators are allowed here, so "1,234.5" gives 1234.5. No latitude or
        ' longitude range check is made.
        Return Double.TryParse(s, Globalization.NumberStyles.AllowLeadingWhite Or _
                                   Globalization.NumberStyles.AllowTrailingWhite Or _
                                   Globalization.NumberStyles.AllowLeadingSign Or _
                                   Globalization.NumberStyles.AllowDecimalPoint Or _
                                   Globalization.NumberStyles.AllowThousands Or _
                                   Globalization.NumberStyles.AllowExponent, _
                                   CultureInfo.InvariantCulture, d)
    End Function

    ' ------------------------------------------------------------------------------------------
    ' マーカー管理（Option A: 1 行目のマーカーを editOneMarker として保持）
    ' ------------------------------------------------------------------------------------------
    Private Sub AddOrMove(lat As Double, lng As Double, dgv As DataGridView)

        ' The marker is tagged with the grid's No as an Integer, or -1 when no readable No row
        ' exists.
        If editOverlay Is Nothing Then Exit Sub

        ' ① DataGridView から番号（No）を取得
        Dim lvwNo As Integer = -1

        If TryGetRowNo(dgv, lvwNo) = False Then
            ' 取得失敗で -1
        End If

        Dim marker As GMapMarker = AddOrMoveMarker(lat, lng)
        If marker Is Nothing Then Exit Sub

        marker.Tag = lvwNo

        ' MakeMarkerTips takes the row index and shows it plus one, so the grid's No goes in as No - 1.
        marker.ToolTipText = PinBitmapFactory.MakeMarkerTips(lvwNo - 1, lat, lng)
        marker.ToolTipMode = MarkerTooltipMode.OnMouseOver
    End Sub

    ' ------------------------------------------------------------------------------------------
    '　一時マーカー表示
    ' ------------------------------------------------------------------------------------------
    Public Function ShowTemporaryMarker(lat As Double, lng As Double) As GMapMarker

        ' Uses the same single marker as AddOrMove, so it moves any grid-driven marker and clears
        ' that marker's tag and tooltip. It returns Nothing when no overlay is attached.
        Dim marker As GMapMarker = AddOrMoveMarker(lat, lng)
        If marker Is Nothing Then Return Nothing

        ' UIレスの一時マーカー扱い（保存対象外を示すため Tag/ToolTip は空）
        marker.Tag = Nothing
        marker.ToolTipText = ""
        Return marker

    End Function

    ' ------------------------------------------------------------------------------------------
    ' --- MapEditMarkersDirect.vbとは異なり、editOneMarkerに格納している一つのマーカーを常に置き換える ---
    ' ------------------------------------------------------------------------------------------
    Private Function AddOrMoveMarker(lat As Double, lng As Double) As GMapMarker

        If editOverlay Is Nothing Then Return Nothing

        ' An existing marker only changes position; it keeps the style it was created with, even
        ' if MapEditMarkersDirect's style fields have changed since.
        If editOneMarker IsNot Nothing Then

            ' 既に存在する場合、通常マーカーの位置を移動させる
            editOneMarker.Position = New PointLatLng(lat, lng)
            Return editOneMarker
        Else

            ' 通常マーカー（リングマーカーを生成）
            Dim newMarker As GMapMarker = GMapRingMarkers.AddRingMarker(editOverlay, lat, lng, Color.Blue,
                MapEditMarkersDirect._radius, MapEditMarkersDirect._ringWidth, MapEditMarkersDirect._drawBorder,
                MapEditMarkersDirect._borderColor, MapEditMarkersDirect._addCenterCross, MapEditMarkersDirect._crossColor)

            If newMarker Is Nothing Then Return Nothing

            editOneMarker = newMarker
            Return editOneMarker
        End If
    End Function


    ' ------------------------------------------------------------------------------------------
    ' マーカー削除
    ' ------------------------------------------------------------------------------------------
    Public Sub RemoveMarker()

        ' The field is cleared before removal, so the next AddOrMoveMarker creates a new marker
        ' even if the overlay no longer held the old one.
        If editOverlay Is Nothing Then Exit Sub
        If editOneMarker Is Nothing Then Exit Sub

        ' --- 通常マーカー（GMapOverlay Markers）のMainマーカーを削除 ---
        Dim old As GMapMarker = editOneMarker
        editOneMarker = Nothing

        If old IsNot Nothing AndAlso editOverlay.Markers.Contains(old) Then
            editOverlay.Markers.Remove(old)
        End If
    End Sub

End Module
