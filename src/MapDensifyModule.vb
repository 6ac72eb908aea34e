' Adds interpolated points to a GPX ListView wherever two neighbouring rows are farther apart than
' a chosen step, and removes rows again by the mark text written into them.
' DensifyInner_ByDistance first gets the number of points to add from EstimateTotalGen, which sets
' the progress total. It then walks each pair of rows, reads their positions through
' TryGetLatLngByIndex and lets GetInsertCount decide how many points fit. It inserts those points
' through the map form and writes the mark text into each new row. DeleteRowsByMarkText deletes
' every row whose mark column equals the text it is given, so it can remove the rows of a run that
' used a non-empty mark.
Imports GMap.NET

Public Module MapDensifyModule


    ' ==================================================
    '   緯度経度のトリミングによる重複判定を避けるため、イプシロン距離を設定
    '   2頂点間距離 = 0.05m 程度は deviationされていると思われる点はエラーに含める
    ' ==================================================
    Private Const EPS_SNAP_METERS As Double = 0.05

    Public Sub DensifyInner_ByDistance(ByVal frm As frmMap,
                                       ByVal lvw As ListView,
                                       ByVal stepMeters As Double,
                                       Optional ByVal markText As String = "")

        ' Invalid input shows a message and returns before the ListView is changed or any progress
        ' display begins.
        If (frm Is Nothing) OrElse (lvw Is Nothing) Then Exit Sub
        If (stepMeters <= 0.0) Then
            Call CM.InfoMsg(
            "Step distance must be > 0.", "")
            Exit Sub
        End If
        If (lvw.Items.Count < 2) Then
            Call CM.InfoMsg(
            "Need at least two points.", "")
            Exit Sub
        End If

        If (markText Is Nothing) Then markText = ""

        Dim strPrg As String = $"Densifying (step={stepMeters.ToString("F1", System.Globalization.CultureInfo.InvariantCulture)} m)"

        ' The estimate scans the rows before any insert; when it is zero the user is told and
        ' nothing else happens.
        Dim totalGen As Integer = EstimateTotalGen(lvw, stepMeters)

        If (totalGen <= 0) Then
            Call CM.InfoMsg(
            "No segments exceed the step distance.", "")
            Exit Sub
        End If

        Call ProgressHub.PROGRESS_BEGIN(strPrg, False, "MAP", False)

        Dim insertedCount As Integer = 0

        ' Redraw and layout stay suspended for the whole run; the Finally block resumes them and
        ' ends the progress display, even if an insert fails or throws.
        lvw.BeginUpdate()
        lvw.SuspendLayout()
        Try
            Dim i As Integer = 0
            ' Items.Count is read on every pass because inserts make the list longer; after a
            ' segment, i jumps by insertCount + 1, e.g. from 4 to 7 after two inserts, which
            ' reaches the segment's second row when the new rows sit at 5 and 6.
            Do While (i < lvw.Items.Count - 1)

                Dim pt1 As PointLatLng = Nothing
                Dim pt2 As PointLatLng = Nothing

                ' A row without a readable position is skipped along with its pair, and i advances
                ' by one row.
                If (TryGetLatLngByIndex(lvw, i, pt1) = False) Then                   'pt1情報の読み出し
                    i += 1
                    Continue Do
                End If
                If (TryGetLatLngByIndex(lvw, i + 1, pt2) = False) Then               'pt2情報の読み出し
                    i += 1
                    Continue Do
                End If

                Dim seg As Double = GeoDistance.GetDistanceMeters(pt1, pt2)
                If (seg <= 0.0) Then
                    i += 1
                    Continue Do
                End If
                Dim insertCount As Integer = GetInsertCount(seg, stepMeters)
                If (insertCount <= 0) Then
                    i += 1
                    Continue Do
                End If

                ' Every new point lies on the bearing from pt1 to pt2 at a whole multiple of the
                ' step from pt1; e.g. a 25 m segment with a 10 m step gets points 10 m and 20 m
                ' from pt1.
                Dim bearing As Double = GeoDistance.GetBearingDeg(pt1, pt2)                     'pt1からpt2への方位角を計算
                For n As Integer = 1 To insertCount
                    Dim offset As Double = stepMeters * n
                    Dim ptNew As PointLatLng = GeoDistance.GetDestinationPoint(pt1, bearing, offset)   'pt1からoffset位置の緯度経度
                    ' The ID counts on from the segment's first row, so with i = 4 the new points
                    ' get 5 and 6.
                    Dim ptGenId As Integer = i + n                                                  'セグメント相対ID
                    Dim insIdx As Integer = frm.AddPointToLVW(lvw, ptNew, 0.0, True, False, Nothing, ptGenId)  'データ挿入
                    ' Returning here still runs the Finally block; rows added earlier in the same
                    ' call stay in the list.
                    If (insIdx < 0) Then                                                            'データ挿入失敗
                        Exit Sub
                    End If
                    If (insIdx >= 0 AndAlso insIdx < lvw.Items.Count) Then
                        Call SetMarkText(lvw.Items(insIdx), markText)                               'マーク文字列の設定
                    End If

                    insertedCount += 1
                    ' Progress is measured against the total estimated before the loop started.
                    Call ProgressHub.PROGRESS_UPDATEEX(insertedCount, totalGen,
                                                       $"Inserting {insertedCount}/{totalGen}", 5, False, "MAP", False, 100)

                Next
                '挿入した件数分、インデックスをまとめてインクリメント
                i += (insertCount + 1)
            Loop
        Finally
            lvw.ResumeLayout()
            lvw.EndUpdate()

            Call ProgressHub.PROGRESS_END(strPrg, False, "MAP", False)
        End Try
    End Sub

    ''' <summary>
    ''' Rows are visited from the last index down, so RemoveAt does not shift rows still to be
    ''' checked; an empty mark is refused because every row with a blank or missing mark column
    ''' would match it.
    ''' </summary>
    Public Sub DeleteRowsByMarkText(ByVal lvw As ListView, ByVal markText As String)

        If (lvw Is Nothing) Then Exit Sub
        If (markText Is Nothing OrElse markText = "") Then Exit Sub
        If (lvw.Items.Count <= 0) Then Exit Sub

        Dim strPrg As String = "Deleting Marked Rows"
        Call ProgressHub.PROGRESS_BEGIN(strPrg, False, "MAP", False)

        lvw.BeginUpdate()
        lvw.SuspendLayout()
        Try
            For i As Integer = lvw.Items.Count - 1 To 0 Step -1
                Dim it As ListViewItem = lvw.Items(i)
                If (it Is Nothing) Then
                    Continue For
                End If
                Dim s As String = GetSubText(it, LVW_CHK)
                If (s = markText) Then
                    lvw.Items.RemoveAt(i)           'データ1行削除
                End If
            Next
        Finally
            lvw.ResumeLayout()
            lvw.EndUpdate()

            Call ProgressHub.PROGRESS_END(strPrg, False, "MAP", False)
        End Try
    End Sub

    ' ============================================================
    '  Private helpers
    ' ============================================================
    Private Function EstimateTotalGen(ByVal lvw As ListView,
                                      ByVal stepMeters As Double) As Integer
        ' Applies the same pair and count rules as the insertion loop to the rows as they are
        ' before any insert; the result is used as the progress total and to decide whether any
        ' segment needs points.
        If (lvw Is Nothing) Then Return 0
        If (lvw.Items.Count < 2) Then Return 0
        If (stepMeters <= 0.0) Then Return 0

        Dim total As Integer = 0
        For i As Integer = 0 To lvw.Items.Count - 2
            Dim pt1 As PointLatLng = Nothing
            Dim pt2 As PointLatLng = Nothing
            If (TryGetLatLngByIndex(lvw, i, pt1) = False) Then Continue For
            If (TryGetLatLngByIndex(lvw, i + 1, pt2) = False) Then Continue For

            Dim seg As Double = GeoDistance.GetDistanceMeters(pt1, pt2)
            If (seg <= 0.0) Then Continue For

            Dim Insertpoint As Integer = GetInsertCount(seg, stepMeters)

            If (Insertpoint > 0) Then
                total += Insertpoint
            End If
        Next

        Return total
    End Function

    Private Function GetInsertCount(ByVal segLen As Double,
                                    ByVal stepMeters As Double) As Integer
        If (segLen <= 0.0) Then Return 0
        If (stepMeters <= 0.0) Then Return 0

        '緯度経度のトリミングによる重複判定を避けるため、イプシロン距離を設定
        '2頂点間距離 = stepMeters + 0.05m 程度は generatedされない
        Dim A = segLen - EPS_SNAP_METERS
        ' The epsilon is subtracted first, so a segment must be longer than the step by more than
        ' 0.05 m to get a point; e.g. 10.04 m with a 10 m step gives A = 9.99 and no insert.
        If (A <= stepMeters) Then Return 0                             'insert pointなし

        ' e.g. 25 m with a 10 m step gives A = 24.95 and Floor(2.495) = 2 points.
        Dim count As Integer = CInt(Math.Floor(A / stepMeters))
        If (count < 0) Then count = 0
        Return count
    End Function

    Private Function TryGetLatLngByIndex(ByVal lvw As ListView,
                                         ByVal index As Integer,
                                         ByRef pt As PointLatLng) As Boolean
        ' pt is reset first, so a False result leaves (0, 0).
        pt = New PointLatLng(0, 0)

        If (lvw Is Nothing) Then Return False
        If (index < 0) OrElse (index >= lvw.Items.Count) Then Return False

        Dim it As ListViewItem = lvw.Items(index)
        If (it Is Nothing) Then Return False

        ' The tag's coordinates are used when present; the cell text is parsed only for rows
        ' without a T_GPX_LISTITEM tag.
        Dim gli As frmMain.T_GPX_LISTITEM = TryCast(it.Tag, frmMain.T_GPX_LISTITEM)
        If (gli IsNot Nothing) Then
            pt = New PointLatLng(gli.Latitude, gli.Longitude)
            Return True
        End If

        ' fallback（通常通らない運用だが保険）
        Dim lat As Double
        Dim lon As Double
        If (TryParseInv(GetSubText(it, LVW_LATI), lat) = False) Then Return False
        If (TryParseInv(GetSubText(it, LVW_LONG), lon) = False) Then Return False

        pt = New PointLatLng(lat, lon)
        Return True
    End Function

    Private Sub SetMarkText(ByVal it As ListViewItem, ByVal markText As String)
        'データ1行のマーク列
        If (it Is Nothing) Then Exit Sub
        Dim s As String = markText
        If (s Is Nothing) Then s = ""
        If (s = "") Then s = ""
        If (it.SubItems Is Nothing) Then Exit Sub
        If (it.SubItems.Count <= 0) Then Exit Sub
        ' The mark goes into the LVW_CHK column, which DeleteRowsByMarkText later compares
        ' against.
        it.SubItems(LVW_CHK).Text = s
    End Sub

    Private Function GetSubText(ByVal it As ListViewItem, ByVal index As Integer) As String
        '指定インデックスのサブアイテム文字列の取得
        If (it Is Nothing) Then Return ""
        If (index < 0) Then Return ""
        If (it.SubItems Is Nothing) Then Return ""
        ' An out-of-range or missing subitem reads as empty text.
        If (index >= it.SubItems.Count) Then Return ""
        Return it.SubItems(index).Text
    End Function

    Private Function TryParseInv(ByVal s As String,
                                 ByRef v As Double) As Boolean
        'Double型への変換
        Return Double.TryParse(
            s,
            Globalization.NumberStyles.Float,
            System.Globalization.CultureInfo.InvariantCulture,
            v)
    End Function

End Module
