' Loads colour-rule JSON files named in a delimited path list, normalizes each rule, and maps
' ListView rows to colour indexes by value ranges. LoadColorRulesFromFiles splits and filters the
' list, LoadColorRuleFromJson deserializes one file into a ColorRule, and NormalizeRule adjusts
' that rule in place. BuildColorIndexPerPoint finds the rule's target column through
' ResolveColumnIndex, reads each row's number through TryGetValueFromListView, and picks the first
' bin that contains it. Rules returned by the loader have passed NormalizeRule, so their bin count
' and FallbackIndex stay within COLOR_RULE_MAX.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Globalization
Imports System.IO
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Windows.Forms

Public Module ColorRuleManager

    '-----------------------------------------------
    'Define
    '-----------------------------------------------
    Public Const COLOR_RULE_MAX As Integer = 10

    '-----------------------------------------------
    'work widh json file
    '-----------------------------------------------

    ''' <summary>
    ''' fileList に記載された色付けルール jsonファイル一覧を読み込む
    ''' </summary>
    ''' <param name="fileList">カンマ / セミコロン / 改行区切りのフルパス文字列</param>
    ''' <returns>有効な ColorRule の一覧（存在しないファイルは無視）</returns>
    Public Function LoadColorRulesFromFiles(fileList As String) As List(Of ColorRule)

        Dim result As New List(Of ColorRule)()

        ' Null, empty or blank input yields an empty list rather than Nothing.
        If String.IsNullOrWhiteSpace(fileList) Then
            Return result
        End If

        ' Tracks paths already loaded, compared case-insensitively after variable expansion, so a
        ' file listed twice yields one rule.
        Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        '改行・カンマ・セミコロンなどで分割
        Dim separators() As Char = {ControlChars.Cr, ControlChars.Lf, ";"c, ","c, ControlChars.Tab, "|"c}
        ' Empty pieces between adjacent separators are dropped. A path that itself contains any
        ' separator character is split apart and will not be found.
        Dim items As String() = fileList.Split(separators, StringSplitOptions.RemoveEmptyEntries)

        For Each raw As String In items

            ' Surrounding whitespace is stripped first and then double quotes, so a quoted path
            ' loses its quotes before the existence check.
            Dim filePath As String = raw.Trim().Trim(""""c)
            If filePath.Length = 0 Then Continue For

            '環境変数展開する（%USERPROFILE% など）
            filePath = Environment.ExpandEnvironmentVariables(filePath)

            'フルパスとして解釈できるもの以外は無視（とりあえず）
            If Not Path.IsPathRooted(filePath) Then Continue For
            ' Relative paths were skipped just above. Missing files are skipped silently, and only
            ' existing ones reach the dedupe set.
            If Not File.Exists(filePath) Then Continue For

            ' HashSet.Add returns False for a repeat, so the second occurrence is skipped before
            ' any file is read.
            If Not seen.Add(filePath) Then Continue For

            ' Nothing here means the file could not be read or parsed, and such files are dropped
            ' without a log line.
            Dim rule As ColorRule = LoadColorRuleFromJson(filePath)
            If rule IsNot Nothing Then

                '件数・FBなどをわかりやすく「レポート」（正規化前）
                Dim binsBefore As Integer = 0
                ' Counts are captured before NormalizeRule because it mutates the rule in place.
                ' Comparing before and after lets the debug lines below report truncation or
                ' clamping; for example, 14 raw bins become 10, with 4 skipped.
                Dim fbBefore As Integer = rule.FallbackIndex
                If rule.Bins IsNot Nothing Then binsBefore = rule.Bins.Count

                '事前補正：バリデーション＆件数合わせ
                NormalizeRule(rule)

                '事前補正後データ
                Dim binsAfter As Integer = 0
                If rule.Bins IsNot Nothing Then binsAfter = rule.Bins.Count

                '事前表示(補正の詳細は出していない)
                DebOut($"[COL][JSN][LOD][FILE:{filePath}][NAME:{rule.Name}][COL:{rule.TargetColumn}][BINS:{binsAfter}][FB:{rule.FallbackIndex}]", CM.LVL_DEBUG)

                If binsBefore > binsAfter Then DebOut($"[COL][JSN][BIN][TRN][RAW]:{binsBefore}][NEW:{binsAfter}][SKIP:{binsBefore - binsAfter}]", CM.LVL_DEBUG) 'BINS補正報告
                If fbBefore <> rule.FallbackIndex Then DebOut($"[COL][JSN][FB][CLA][RAW:{fbBefore}][NEW:{rule.FallbackIndex}]", CM.LVL_DEBUG)                'FB補正報告

                ' Rules keep the order of the input list.
                result.Add(rule)
            End If
        Next

        DebOut($"[COL][JSN][LOA][DON][CNT:{result.Count}]", CM.LVL_DEBUG)

        Return result
    End Function

    ''' <summary>
    ''' One value range. Both ends are inclusive in BuildColorIndexPerPoint, and a missing min or
    ''' max key deserializes to 0.
    ''' </summary>
    Public Class ColorBin
        <JsonPropertyName("min")>
        Public Property Min As Double

        <JsonPropertyName("max")>
        Public Property Max As Double
    End Class

    ''' <summary>
    ''' rule データ本体
    ''' </summary>
    Public Class ColorRule

        <JsonPropertyName("name")>
        Public Property Name As String

        <JsonPropertyName("target_column")>
        Public Property TargetColumn As String

        <JsonPropertyName("bins")>
        Public Property Bins As List(Of ColorBin)

        ''' <summary>
        ''' Index used when a row's value fits no bin or cannot be parsed. NormalizeRule clamps it
        ''' to 0 through 9 without comparing it to the bin count.
        ''' </summary>
        <JsonPropertyName("fallbackIndex")>
        Public Property FallbackIndex As Integer

    End Class

    ''' <summary>
    ''' jsonカラールール１ファイルを読み込む
    ''' シリアライズは特になく、そのままColorRuleから読み込む
    ''' </summary>
    ''' <param name="jsonPath"></param>
    ''' <returns></returns>
    Private Function LoadColorRuleFromJson(jsonPath As String) As ColorRule

        ' Any exception, whether from reading or from malformed JSON, returns Nothing. A file
        ' holding only the JSON literal null also yields Nothing.
        Try
            Dim jsonText As String = File.ReadAllText(jsonPath)

            ' Case-insensitive matching lets keys such as TARGET_COLUMN or Bins bind. The
            ' underscore in target_column is still required.
            Dim options As New JsonSerializerOptions With {
                .PropertyNameCaseInsensitive = True
            }

            Return JsonSerializer.Deserialize(Of ColorRule)(jsonText, options)

        Catch
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Mutates the rule in place. It guarantees a non-null Bins list, trims Name and TargetColumn,
    ''' keeps only the first COLOR_RULE_MAX bins and clamps FallbackIndex, so 15 becomes 9 and -3
    ''' becomes 0.
    ''' </summary>
    Private Sub NormalizeRule(rule As ColorRule)

        If rule Is Nothing Then Exit Sub

        If rule.Bins Is Nothing Then rule.Bins = New List(Of ColorBin)()

        '文字列の整形Trim
        If rule.Name IsNot Nothing Then rule.Name = rule.Name.Trim()
        If rule.TargetColumn IsNot Nothing Then rule.TargetColumn = rule.TargetColumn.Trim()

        'Binsの数は制限
        If rule.Bins.Count > COLOR_RULE_MAX Then rule.Bins.RemoveRange(COLOR_RULE_MAX, rule.Bins.Count - COLOR_RULE_MAX)

        'FallbackIndex越境チェック
        If rule.FallbackIndex < 0 Then rule.FallbackIndex = 0
        If rule.FallbackIndex > COLOR_RULE_MAX - 1 Then rule.FallbackIndex = COLOR_RULE_MAX - 1

    End Sub

    ''' <summary>
    ''' 現在のVBリスト or GridビューのカラムインデックスをTargetColumnの文字列から取得
    ''' </summary>
    ''' <param name="targetColumnName">色付けルール（json）の中に記載されたHedder文字列</param>
    ''' <param name="lvw">現在リストに展開されているカラムHedder</param>
    ''' <returns>見つかればカラム番号 / 見つからなければ -1 を返す</returns>
    Private Function ResolveColumnIndex(targetColumnName As String, lvw As ListView) As Integer

        ' A blank name matches nothing, so the caller gets -1 and falls back to the row's first
        ' cell.
        If String.IsNullOrWhiteSpace(targetColumnName) Then Return -1

        Dim key As String = targetColumnName.Trim()

        ' まず引数の ListView があればそこから（優先）
        If lvw IsNot Nothing AndAlso lvw.Columns.Count > 0 Then
            ' Headers are tried in column order and the first hit wins. A header matches either
            ' exactly or by its text before the first parenthesis, so key Speed matches header
            ' "Speed (km/h)".
            For i As Integer = 0 To lvw.Columns.Count - 1
                Dim colHead As String = lvw.Columns(i).Text
                If String.IsNullOrEmpty(colHead) Then Continue For

                If String.Equals(colHead, key, StringComparison.OrdinalIgnoreCase) Then
                    Return i
                End If

                Dim idx As Integer = colHead.IndexOf("("c)
                ' idx > 0 requires text before the parenthesis, so a header that starts with ( is
                ' only compared whole.
                If idx > 0 Then
                    Dim before As String = colHead.Substring(0, idx).Trim()
                    If String.Equals(before, key, StringComparison.OrdinalIgnoreCase) Then
                        Return i
                    End If
                End If
            Next
        End If

        ' 次に グローバル定義 LVW_COL_NAMES から探す（存在していれば）
        If Globals.LVW_COL_NAMES IsNot Nothing AndAlso Globals.LVW_COL_NAMES.Length > 0 Then
            ' Reached only when the ListView is null, has no columns or has no match. The returned
            ' value is a position in LVW_COL_NAMES, matched by the same two rules.
            For i As Integer = 0 To Globals.LVW_COL_NAMES.Length - 1
                Dim nm As String = Globals.LVW_COL_NAMES(i)
                If String.IsNullOrEmpty(nm) Then Continue For

                If String.Equals(nm, key, StringComparison.OrdinalIgnoreCase) Then
                    Return i
                End If

                Dim idx As Integer = nm.IndexOf("("c)
                If idx > 0 Then
                    Dim before As String = nm.Substring(0, idx).Trim()
                    If String.Equals(before, key, StringComparison.OrdinalIgnoreCase) Then
                        Return i
                    End If
                End If
            Next
        End If

        Return -1
    End Function

    ''' <summary>
    ''' ListView のセルから data としての数値を取り出す
    ''' </summary>
    ''' <param name="lv">list view obj</param>
    ''' <param name="row">row index</param>
    ''' <param name="col">col index</param>
    ''' <param name="value">data value(Double)</param>
    ''' <returns>found value or not</returns>
    Private Function TryGetValueFromListView(lv As ListView, row As Integer, col As Integer, ByRef value As Double) As Boolean

        'データ見つからない場合
        value = 0.0R
        '確認すべきビューがない場合
        If lv Is Nothing Then Return False
        '不正なrowindexの場合
        If row < 0 OrElse row >= lv.Items.Count Then Return False

        ' A column of -1, or a column past the row's subitems, falls back to the item's own text,
        ' which is SubItems(0) in a ListView.
        Dim txt As String = ""
        '必要なカラムが存在している場合数値を抽出
        If col >= 0 AndAlso lv.Items(row).SubItems.Count > col Then
            txt = lv.Items(row).SubItems(col).Text
        Else
            ' colが未設定 or 範囲外のときは先頭セルを使う（保険）
            txt = lv.Items(row).Text
        End If

        '数値に変換可能かを確認
        If String.IsNullOrWhiteSpace(txt) Then Return False

        Dim d As Double
        ' Commas become dots before invariant parsing, so 12,5 reads as 12.5, while 1,234.5
        ' becomes 1.234.5 and fails. NumberStyles.Any also accepts signs, exponents and
        ' surrounding whitespace.
        If Double.TryParse(txt.Trim().Replace(",", "."), NumberStyles.Any, CultureInfo.InvariantCulture, d) Then
            value = d
            Return True
        End If

        ' Unparsable text leaves value at 0 and returns False, which makes the caller use
        ' FallbackIndex.
        Return False

    End Function


    '-----------------------------------------------
    ' work with listview and color bin
    '-----------------------------------------------
    ''' <summary>
    ''' ColorRule と ListView から、各行に対応する colorIndex 配列を生成する
    ''' </summary>
    ''' <param name="rule">色付けルール</param>
    ''' <param name="lvw">ListView</param>
    ''' <returns>
    ''' 0〜9 の色インデックス (FallbackIndex 含む)。  
    ''' lv が NULL または空なら、Array.Empty(Of Integer)() を返す。
    ''' </returns>
    Public Function BuildColorIndexPerPoint(rule As ColorRule, lvw As ListView) As Integer()

        ' A null rule or ListView, or zero rows, yields an empty array, never Nothing. Otherwise
        ' the array has one entry per ListView item, in item order.
        If rule Is Nothing OrElse lvw Is Nothing Then
            Return Array.Empty(Of Integer)()
        End If

        Dim rowCount As Integer = lvw.Items.Count
        If rowCount <= 0 Then
            Return Array.Empty(Of Integer)()
        End If

        ' 対応する列インデックスを決定
        Dim colIndex As Integer = ResolveColumnIndex(rule.TargetColumn, lvw)

        ' Bins を取得
        Dim bins As List(Of ColorRuleManager.ColorBin) =
        If(rule.Bins, New List(Of ColorRuleManager.ColorBin)())

        Dim result(0 To rowCount - 1) As Integer

        For row As Integer = 0 To rowCount - 1

            Dim v As Double = 0.0R
            Dim ok As Boolean = TryGetValueFromListView(lvw, row, colIndex, v)

            ' Each row starts at FallbackIndex and keeps it when the value is missing, unparsable
            ' or outside every bin.
            Dim idx As Integer = rule.FallbackIndex

            If ok AndAlso bins.Count > 0 Then
                ' Bins are scanned in list order and the first range containing v wins. With bins
                ' [0,10] and [10,20], v = 10 gives 0 and v = 25 gives FallbackIndex.
                For i As Integer = 0 To bins.Count - 1
                    Dim bin = bins(i)
                    If v >= bin.Min AndAlso v <= bin.Max Then
                        idx = i
                        Exit For
                    End If
                Next
            End If

            result(row) = idx
        Next

        Return result
    End Function

End Module
